' Code-behind for a WPF dialog that builds or edits a permissions filter through checkboxes
' instead of a condition tree. On load, an existing filter that
' FilterDefinitionItem.CanFilterBeShownInSimpleView accepts is copied into _CurrentFilter, and its
' object and permission conditions are read back into the boxes; any category with no condition
' defaults to "all" or "both". OK and the Advanced button both call BuildFilter first, which
' validates the boxes and then clears and refills _CurrentFilter's condition lists. OK then saves
' the filter to a file and returns it through SelectedFilter, while Advanced hands it unsaved to
' EditFilterDialog and takes that dialog's outcome as its own. Domain and credentials come from
' the caller and are only passed on to the child dialogs.
Imports System.IO

Imports Prinovan.ActiveDirectory.Dialogs
Imports Prinovan.ActiveDirectory.DomainInfo
Imports Prinovan.ActiveDirectory.Permissions
Imports System.Windows
Imports System.Windows.Controls

Public Class EditFilterSimpleDialog

    ''' <summary>
    ''' Working filter that BuildFilter rewrites. It starts as a new FilterDefinition and is
    ''' replaced with SelectedFilter.Copy() when an existing filter is loaded.
    ''' </summary>
    Private _CurrentFilter As New FilterDefinition
    ''' <summary>
    ''' Permission picked in EnterPermissionDialog or restored from a loaded condition. Nothing
    ''' means none has been picked, which BuildFilter rejects while PermissionsChk is ticked.
    ''' </summary>
    Private _SelectedPermission As FilterPermissionValue
    ''' <summary>
    ''' Options that go with _SelectedPermission. They are stored on the individual-permission
    ''' condition and handed back to EnterPermissionDialog, so it reopens with them.
    ''' </summary>
    Private _SelectedPermissionOptions As FilterCondition.FilterOption = FilterCondition.FilterOption.None

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Filter to edit on entry, or Nothing for a new one. After a successful OK or advanced edit it
    ''' holds the resulting filter for the caller to read.
    ''' </summary>
    Public Property SelectedFilter As FilterDefinition
    ''' <summary>
    ''' Domain and the two credential properties below are only forwarded to child dialogs. The
    ''' picker gets credentials only when Username is non-empty.
    ''' </summary>
    Public Property Domain As String
    Public Property Username As String
    Public Property Password As String

    ''' <summary>
    ''' Lets the user pick one principal from AD and writes it into PermissionsAccountBox as NetBIOS
    ''' domain, backslash, principal name, or the bare name when no NetBIOS domain comes back. For
    ''' example, CORP and jsmith give "CORP\jsmith". BuildFilter later stores that text as the
    ''' principal condition's value.
    ''' </summary>
    Private Sub BrowsePrincipalPermissionsBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowsePrincipalPermissionsBtn.Click

        Dim ADSelectDialog As New Prinovan.ActiveDirectory.Dialogs.SelectAdObjectDialog
        ADSelectDialog.Title = "Select Security Principal"
        ADSelectDialog.SelectSingleAccount = True
        ADSelectDialog.AllowedTypes = New List(Of AdObjectType) From {AdObjectType.WindowsGroup,
                                                                       AdObjectType.User,
                                                                       AdObjectType.Computer,
                                                                       AdObjectType.ForeignSecurityPrincipal,
                                                                       AdObjectType.WellKnownSecurityPrincipal}
        ADSelectDialog.AllowDomainChange = True
        ADSelectDialog.DefaultDomain = Domain
        If Not (String.IsNullOrEmpty(Username)) Then
            ADSelectDialog.Username = Username
            ADSelectDialog.Password = Password
        End If
        ADSelectDialog.DefaultObjectTypeSelection = AdObjectType.User
        ' ShowDialog returns a nullable Boolean, and Nothing counts as False here. Only the first
        ' selected account is read, and SelectSingleAccount limits the choice to one.
        If ADSelectDialog.ShowDialog Then
            If String.IsNullOrEmpty(ADSelectDialog.SelectedAccounts(0).NetbiosDomainName) Then
                PermissionsAccountBox.Text = ADSelectDialog.SelectedAccounts(0).PrincipalName
            Else
                PermissionsAccountBox.Text = ADSelectDialog.SelectedAccounts(0).NetbiosDomainName & "\" & ADSelectDialog.SelectedAccounts(0).PrincipalName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates the boxes in a fixed order and stops at the first problem with a message and
    ''' False, leaving _CurrentFilter untouched. Only after every check passes does it rebuild the
    ''' condition lists. An exception during the rebuild is shown and returns False, and by then the
    ''' lists may already be partly rebuilt.
    ''' </summary>
    Private Function BuildFilter() As Boolean
        ' Only null or empty is rejected, so a name made of spaces passes.
        If String.IsNullOrEmpty(FilterNameBox.Text) Then
            MessageBox.Show("Please enter a name for this filter", "No Name Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

        ' Check if at least one type of object to be included in the results has been selected
        If AllObjectTypesChk.IsChecked = False AndAlso
           OrgChk.IsChecked = False AndAlso
           ContainerChk.IsChecked = False AndAlso
           UserChk.IsChecked = False AndAlso
           ContactChk.IsChecked = False AndAlso
           GroupsChk.IsChecked = False AndAlso
           ComputersChk.IsChecked = False Then

            ' IsChecked is nullable, and "= False" is true only for a definite False. A box in the
            ' indeterminate state therefore counts as selected in these checks.
            MessageBox.Show("Please select at least one type of object to be included in the results", "No AD Object Type Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

        ' Check if at least one type of inheritance selected
        If ObjectInheritingChk.IsChecked = False AndAlso
           ObjectNotInheritingChk.IsChecked = False Then

            MessageBox.Show("Please select to include objects that are inheriting permissions or objects that are not inheriting permissions (or both)", "No Inheritance Type Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

        ' Check if at least one type of allow/deny selected
        If AllowChk.IsChecked = False AndAlso
           DenyChk.IsChecked = False Then

            MessageBox.Show("Please select to include permissions that are Allow entries or Deny entries (or both)", "No Allow/Deny Type Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

        ' Check if at least one type of permission inheritance selected
        If PermissionInheritedChk.IsChecked = False AndAlso
           PermissionNotInheritedChk.IsChecked = False Then

            MessageBox.Show("Please select to include permissions that are inherited or permissions that are not inherited (or both)", "No Permission Inheritance Type Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

        'Check that a permission principal has been specified
        If PermissionPrincipalChk.IsChecked Then

            ' The placeholder text counts as no account, as do blank or whitespace-only entries.
            ' The DOMAIN\name format itself is not checked.
            If (Not String.IsNullOrWhiteSpace(PermissionsAccountBox.Text) AndAlso
                PermissionsAccountBox.Text <> "DOMAIN\Username or DOMAIN\GroupName") = False Then
                MessageBox.Show("Please enter an account or group name (in the format of DOMAIN\Username) or deselect the option to only find permissions for a specific account", "No Account Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If

        End If

        'Check whether the permissions check box is checked and that a permission has been specified
        If PermissionsChk.IsChecked Then

            ' Only the presence of a permission is checked. Its options are taken as they are.
            If _SelectedPermission Is Nothing Then
                MessageBox.Show("Please select a permission or deselect the option to only find permission entries where a specific permissions is being used", "No Permission Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If

        End If


        Try
            _CurrentFilter.Name = FilterNameBox.Text
            ' Both lists are cleared first because BuildFilter can run more than once on the same
            ' filter. For example, a failed save after OK leaves the dialog open for another try,
            ' and without the clear a second call would append duplicate conditions.
            _CurrentFilter.ObjectConditions.Clear()
            _CurrentFilter.PermissionConditions.Clear()

            Dim tmpCondition As FilterCondition

            'Add object conditions
            If Not (ObjectInheritingChk.IsChecked AndAlso ObjectNotInheritingChk.IsChecked) Then
                ' Reached only when exactly one box is ticked: both ticked skips this block
                ' because any object matches, and neither ticked was rejected above. Value True
                ' keeps objects that inherit permissions, and False keeps those that do not.
                If ObjectInheritingChk.IsChecked Then
                    _CurrentFilter.ObjectConditions.Add(New FilterCondition With {
                        .IsSimpleFilterCondition = True,
                        .IsObjectCondition = True,
                        .Type = FilterCondition.FilterTargetType.ObjectInheritsPermissions,
                        .Operator = FilterCondition.FilterOperator.Equals,
                        .Value = True})
                ElseIf ObjectNotInheritingChk.IsChecked Then
                    _CurrentFilter.ObjectConditions.Add(New FilterCondition With {
                        .IsSimpleFilterCondition = True,
                        .IsObjectCondition = True,
                        .Type = FilterCondition.FilterTargetType.ObjectInheritsPermissions,
                        .Operator = FilterCondition.FilterOperator.Equals,
                        .Value = False})
                End If
            End If

            ' An unticked box adds nothing, so advanced-view-only objects are included.
            ' Window_Loaded ticks this box only for a condition whose Value is False.
            If ExcludeAdvancedViewChk.IsChecked Then
                _CurrentFilter.ObjectConditions.Add(New FilterCondition With {
                    .IsSimpleFilterCondition = True,
                    .IsObjectCondition = True,
                    .Type = FilterCondition.FilterTargetType.ObjectShowInAdvancedViewOnly,
                    .Operator = FilterCondition.FilterOperator.Equals,
                    .Value = False})
            End If

            'Object class filters
            If AllObjectTypesChk.IsChecked = False Then
                ' With AllObjectTypesChk ticked no class condition is added, and Window_Loaded
                ' reads that back as all types. The order of these calls decides which class can
                ' become the top-level condition. For example, organizationalUnit wins over
                ' container when both are ticked.
                If OrgChk.IsChecked Then
                    AddObjectClassFilterItem("organizationalUnit")
                End If

                If ContainerChk.IsChecked Then
                    AddObjectClassFilterItem("container")
                End If

                If ComputersChk.IsChecked Then
                    AddObjectClassFilterItem("computer")
                End If

                If UserChk.IsChecked Then
                    AddObjectClassFilterItem("user")
                End If

                If ContactChk.IsChecked Then
                    AddObjectClassFilterItem("contact")
                End If

                If GroupsChk.IsChecked Then
                    AddObjectClassFilterItem("group")
                End If
            End If

            'Permission conditions
            If Not (AllowChk.IsChecked AndAlso DenyChk.IsChecked) Then
                ' Same pattern as object inheritance: one condition only when exactly one box is
                ' ticked, with Value True for Allow entries and False for Deny entries.
                If AllowChk.IsChecked Then
                    _CurrentFilter.PermissionConditions.Add(New FilterCondition With {
                        .IsSimpleFilterCondition = True,
                        .IsObjectCondition = False,
                        .Type = FilterCondition.FilterTargetType.PermissionAllowOrDeny,
                        .Operator = FilterCondition.FilterOperator.Equals,
                        .Value = True})
                ElseIf DenyChk.IsChecked Then
                    _CurrentFilter.PermissionConditions.Add(New FilterCondition With {
                        .IsSimpleFilterCondition = True,
                        .IsObjectCondition = False,
                        .Type = FilterCondition.FilterTargetType.PermissionAllowOrDeny,
                        .Operator = FilterCondition.FilterOperator.Equals,
                        .Value = False})
                End If
            End If

            If Not (PermissionInheritedChk.IsChecked AndAlso PermissionNotInheritedChk.IsChecked) Then
                ' Value True keeps inherited permission entries and False keeps explicit ones.
                ' Both ticked adds nothing.
                If PermissionInheritedChk.IsChecked Then
                    _CurrentFilter.PermissionConditions.Add(New FilterCondition With {
                        .IsSimpleFilterCondition = True,
                        .IsObjectCondition = False,
                        .Type = FilterCondition.FilterTargetType.PermissionIsInherited,
                        .Operator = FilterCondition.FilterOperator.Equals,
                        .Value = True})
                ElseIf PermissionNotInheritedChk.IsChecked Then
                    _CurrentFilter.PermissionConditions.Add(New FilterCondition With {
                        .IsSimpleFilterCondition = True,
                        .IsObjectCondition = False,
                        .Type = FilterCondition.FilterTargetType.PermissionIsInherited,
                        .Operator = FilterCondition.FilterOperator.Equals,
                        .Value = False})
                End If
            End If

            If PermissionPrincipalChk.IsChecked Then
                ' The account text is stored exactly as typed, so "CORP\jsmith" becomes the
                ' condition's Value. If neither group box is ticked, Options is left unset.
                tmpCondition = New FilterCondition With {
                    .IsSimpleFilterCondition = True,
                    .IsObjectCondition = False,
                    .Type = FilterCondition.FilterTargetType.PermissionPrincipalUsername,
                    .Operator = FilterCondition.FilterOperator.Equals,
                    .Value = PermissionsAccountBox.Text}

                If AllGroupsChk.IsChecked Then
                    ' AllGroupsChk is tested first and stores CheckAllGroupMembers, while
                    ' DirectGroupsChk stores CheckDirectGroupMembers. Window_Loaded reads these
                    ' back the same way: CheckDirectGroupMembers ticks only DirectGroupsChk, and
                    ' CheckAllGroupMembers ticks both. Keep the two mappings in step or a saved
                    ' filter will reload with different boxes.
                    tmpCondition.Options = FilterCondition.FilterOption.CheckAllGroupMembers
                ElseIf DirectGroupsChk.IsChecked Then
                    tmpCondition.Options = FilterCondition.FilterOption.CheckDirectGroupMembers
                End If

                ' Conditions go into PermissionConditions in the order this code runs: allow/deny,
                ' then permission inheritance, then principal, then individual permission.
                _CurrentFilter.PermissionConditions.Add(tmpCondition)
            End If

            If PermissionsChk.IsChecked Then
                ' The permission object and its options are stored together on one condition, and
                ' Window_Loaded restores both from it.
                _CurrentFilter.PermissionConditions.Add(New FilterCondition With {
                    .IsSimpleFilterCondition = True,
                    .IsObjectCondition = False,
                    .Type = FilterCondition.FilterTargetType.PermissionIndividualPermissionItem,
                    .Operator = FilterCondition.FilterOperator.Equals,
                    .Value = _SelectedPermission,
                    .Options = _SelectedPermissionOptions})
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("Error building filter from selections: " & ex.Message, "Error Building Filter", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends one objectClass equality condition for the given class name. The first class becomes
    ''' a top-level condition only when the list is still empty; every later class is added as a
    ''' child of a single group condition.
    ''' </summary>
    Private Sub AddObjectClassFilterItem(ClassName As String)

        Dim tmpCondition As FilterCondition

        ' The list is empty only when BuildFilter added no inheritance or advanced-view
        ' condition, because those are added before any class. Example: with none of them and
        ' OU, container and user ticked, "organizationalUnit" stays a top-level condition, and
        ' a group joined to it by OR holds "container" then "user" joined by OR. With an
        ' inheritance condition present, all three classes go into the group.
        If _CurrentFilter.ObjectConditions.Count = 0 Then
            _CurrentFilter.ObjectConditions.Add(New FilterCondition With {
                .IsSimpleFilterCondition = True,
                .IsObjectCondition = True,
                .Type = FilterCondition.FilterTargetType.ObjectClass,
                .Operator = FilterCondition.FilterOperator.Equals,
                .Value = ClassName})
        Else

            tmpCondition = Nothing
            ' The first group found is reused. BuildFilter adds no groups of its own, so any group
            ' here was created by an earlier call during the same rebuild.
            For Each objFilter As FilterCondition In _CurrentFilter.ObjectConditions
                If objFilter.IsGroup Then
                    tmpCondition = objFilter
                    Exit For
                End If
            Next

            If tmpCondition Is Nothing Then
                tmpCondition = New FilterCondition()
                tmpCondition.IsGroup = True
                tmpCondition.IsSimpleFilterCondition = True
                ' A group that follows a top-level class is joined to it by OR, so an object of
                ' any of the ticked classes matches.
                tmpCondition.OperatorToPreviousIsOr = (_CurrentFilter.ObjectConditions(0).Type = FilterCondition.FilterTargetType.ObjectClass)

                ' When the first condition is an inheritance or advanced-view condition the flag
                ' is False, so the group is ANDed to it. For example, inherits-True with
                ' organizationalUnit and user ticked yields inherits AND (organizationalUnit OR
                ' user).
                _CurrentFilter.ObjectConditions.Add(tmpCondition)
            End If

            ' Inside the group the first child has no join to a previous sibling and each later
            ' child is ORed. For example, container is added with False and user with True.
            If tmpCondition.Children.Count = 0 Then
                tmpCondition.Children.Add(New FilterCondition With {
                    .IsSimpleFilterCondition = True,
                    .IsObjectCondition = True,
                    .Type = FilterCondition.FilterTargetType.ObjectClass,
                    .Operator = FilterCondition.FilterOperator.Equals,
                    .Value = ClassName,
                    .OperatorToPreviousIsOr = False})
            Else
                tmpCondition.Children.Add(New FilterCondition With {
                    .IsSimpleFilterCondition = True,
                    .IsObjectCondition = True,
                    .Type = FilterCondition.FilterTargetType.ObjectClass,
                    .Operator = FilterCondition.FilterOperator.Equals,
                    .Value = ClassName,
                    .OperatorToPreviousIsOr = True})
            End If

        End If
    End Sub

    Private Sub AdvancedBtn_Click(sender As Object, e As RoutedEventArgs) Handles AdvancedBtn.Click
        SwitchToAdvanced()
    End Sub


    ''' <summary>
    ''' Maps a loaded filter back onto the boxes, reversing BuildFilter. The object boxes are
    ''' cleared first and ticked one by one per condition, and then any category without a condition
    ''' falls back to "all" or "both". Icons are loaded whether or not a filter was given.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'If a filter is being edited, populate the correct controls using the filter defintion
        If SelectedFilter IsNot Nothing Then

            ' A filter with conditions this dialog cannot show is refused. Setting DialogResult to
            ' False closes the modal dialog without changing SelectedFilter.
            If FilterDefinitionItem.CanFilterBeShownInSimpleView(SelectedFilter) Then
                FilterNameBox.Text = SelectedFilter.Name

                ' BuildFilter later clears and refills this copy. SelectedFilter is reassigned
                ' only when OK or the advanced editor succeeds.
                _CurrentFilter = SelectedFilter.Copy()

                Dim blnObjClass As Boolean = False
                AllObjectTypesChk.IsChecked = False
                OrgChk.IsChecked = False
                ContainerChk.IsChecked = False
                UserChk.IsChecked = False
                ContactChk.IsChecked = False
                GroupsChk.IsChecked = False
                ComputersChk.IsChecked = False
                ObjectInheritingChk.IsChecked = False
                ObjectNotInheritingChk.IsChecked = False
                ExcludeAdvancedViewChk.IsChecked = False

                Dim blnObjInheritance As Boolean = False
                For Each objFilter As FilterCondition In _CurrentFilter.ObjectConditions

                    ' Groups are where AddObjectClassFilterItem puts every class after the first,
                    ' so only their objectClass children are read.
                    If objFilter.IsGroup Then
                        For Each objFilterChild As FilterCondition In objFilter.Children
                            If objFilterChild.Type = FilterCondition.FilterTargetType.ObjectClass Then
                                blnObjClass = True
                                ' Names are compared in lower case, so "organizationalUnit"
                                ' matches. An unknown class name ticks no box but still sets
                                ' blnObjClass, which leaves AllObjectTypesChk unticked.
                                Select Case CStr(objFilterChild.Value).ToLower
                                    Case "organizationalunit"
                                        OrgChk.IsChecked = True
                                    Case "container"
                                        ContainerChk.IsChecked = True
                                    Case "user"
                                        UserChk.IsChecked = True
                                    Case "group"
                                        GroupsChk.IsChecked = True
                                    Case "computer"
                                        ComputersChk.IsChecked = True
                                    Case "contact"
                                        ContactChk.IsChecked = True
                                End Select
                            End If
                        Next

                    Else

                        Select Case objFilter.Type
                            Case FilterCondition.FilterTargetType.ObjectClass
                                blnObjClass = True
                                Select Case CStr(objFilter.Value).ToLower
                                    Case "organizationalunit"
                                        OrgChk.IsChecked = True
                                    Case "container"
                                        ContainerChk.IsChecked = True
                                    Case "user"
                                        UserChk.IsChecked = True
                                    Case "group"
                                        GroupsChk.IsChecked = True
                                    Case "computer"
                                        ComputersChk.IsChecked = True
                                    Case "contact"
                                        ContactChk.IsChecked = True
                                End Select
                            Case FilterCondition.FilterTargetType.ObjectInheritsPermissions
                                blnObjInheritance = True
                                ' CBool throws if Value cannot be converted to Boolean. With True
                                ' only ObjectInheritingChk is ticked, and with False only
                                ' ObjectNotInheritingChk.
                                If CBool(objFilter.Value) Then
                                    ObjectInheritingChk.IsChecked = True
                                Else
                                    ObjectNotInheritingChk.IsChecked = True
                                End If
                            ' A Value of True ticks nothing, because BuildFilter never writes one.
                            Case FilterCondition.FilterTargetType.ObjectShowInAdvancedViewOnly
                                If CBool(objFilter.Value) = False Then
                                    ExcludeAdvancedViewChk.IsChecked = True
                                End If
                        End Select
                    End If

                Next

                ' No class condition means all types, matching BuildFilter, which adds none when
                ' AllObjectTypesChk is ticked. Every class box is ticked as well so the form shows
                ' them all.
                If blnObjClass = False Then
                    AllObjectTypesChk.IsChecked = True
                    OrgChk.IsChecked = True
                    ContainerChk.IsChecked = True
                    UserChk.IsChecked = True
                    ContactChk.IsChecked = True
                    GroupsChk.IsChecked = True
                    ComputersChk.IsChecked = True
                Else
                    AllObjectTypesChk.IsChecked = False
                End If

                ' No inheritance condition means objects of both kinds are included, so both boxes
                ' are ticked.
                If blnObjInheritance = False Then
                    ObjectInheritingChk.IsChecked = True
                    ObjectNotInheritingChk.IsChecked = True
                End If

                ' Only these four permission boxes are reset. The principal, group and permission
                ' boxes are only ever ticked here, never cleared.
                PermissionInheritedChk.IsChecked = False
                PermissionNotInheritedChk.IsChecked = False
                AllowChk.IsChecked = False
                DenyChk.IsChecked = False

                Dim blnPermInheritance As Boolean = False
                Dim blnAllowDeny As Boolean = False
                For Each conPermission As FilterCondition In _CurrentFilter.PermissionConditions
                    Select Case conPermission.Type
                        Case FilterCondition.FilterTargetType.PermissionPrincipalUsername
                            PermissionPrincipalChk.IsChecked = True
                            PermissionsAccountBox.Text = CStr(conPermission.Value)
                            If conPermission.Options = FilterCondition.FilterOption.CheckDirectGroupMembers Then
                                DirectGroupsChk.IsChecked = True
                            ElseIf conPermission.Options = FilterCondition.FilterOption.CheckAllGroupMembers Then
                                DirectGroupsChk.IsChecked = True
                                AllGroupsChk.IsChecked = True
                            Else
                                'Do nothing
                            End If
                        Case FilterCondition.FilterTargetType.PermissionAllowOrDeny
                            blnAllowDeny = True
                            If CBool(conPermission.Value) Then
                                AllowChk.IsChecked = True
                            Else
                                DenyChk.IsChecked = True
                            End If
                        ' An object-inheritance condition found in the permission list is ignored
                        ' and ticks nothing.
                        Case FilterCondition.FilterTargetType.ObjectInheritsPermissions
                            'Do nothing
                        Case FilterCondition.FilterTargetType.PermissionIsInherited
                            blnPermInheritance = True
                            If CBool(conPermission.Value) Then
                                PermissionInheritedChk.IsChecked = True
                            Else
                                PermissionNotInheritedChk.IsChecked = True
                            End If
                        ' Restoring both the permission and its options lets BuildFilter pass
                        ' validation without a new pick, and lets SelectPermissionsBtn reopen with
                        ' them. DirectCast throws if Value is not a FilterPermissionValue.
                        Case FilterCondition.FilterTargetType.PermissionIndividualPermissionItem
                            PermissionsChk.IsChecked = True
                            _SelectedPermission = DirectCast(conPermission.Value, FilterPermissionValue)
                            ' The label uses the condition's text with options here, while
                            ' SelectPermissionsBtn_Click uses GetValueDisplayText.
                            PermissionLbl.Text = conPermission.ValueDisplayTextWithOptions
                            _SelectedPermissionOptions = conPermission.Options
                    End Select
                Next

                ' No allow/deny condition means both kinds of entry are included, and the same
                ' rule applies to permission inheritance below.
                If blnAllowDeny = False Then
                    AllowChk.IsChecked = True
                    DenyChk.IsChecked = True
                End If

                If blnPermInheritance = False Then
                    PermissionInheritedChk.IsChecked = True
                    PermissionNotInheritedChk.IsChecked = True
                End If

            Else
                MessageBox.Show("Internal error: This filter contains advanced items and cannot be displayed in the simple filter editor",
                                "Internal Error",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Me.DialogResult = False
            End If
        End If

        ' Icon failures are only written to the debug log, and the dialog stays usable with
        ' whatever images the controls already had.
        Try

            OrgImage.Source = Prinovan.ActiveDirectory.Icons.OrgImage
            ContainersImage.Source = Prinovan.ActiveDirectory.Icons.ContainerImage
            UsersImage.Source = Prinovan.ActiveDirectory.Icons.UserImage
            CompImage.Source = Prinovan.ActiveDirectory.Icons.ComputerImage
            ContactsImage.Source = Prinovan.ActiveDirectory.Icons.ContactImage
            GroupsImage.Source = Prinovan.ActiveDirectory.Icons.GroupImage

        Catch ex As Exception
            'Could happen for many reasons, including AD functional level
            Prinovan.ActiveDirectory.Permissions.Log.WriteDebugEntry("Error loading AD icons: " & ex.Message)
        End Try

    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        ' Setting DialogResult closes the dialog and leaves SelectedFilter as the caller set it.
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' A new filter gets a path in Core.FilterPath named from its UniqueID text plus ".xml", while
    ''' an existing filter keeps its path and overwrites that file. If the save fails, the dialog
    ''' stays open and SelectedFilter is unchanged.
    ''' </summary>
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        If BuildFilter() Then

            'Save our edited or new filter to file
            Try
                If String.IsNullOrEmpty(_CurrentFilter.FilePath) Then
                    _CurrentFilter.FilePath = Path.Combine(Core.FilterPath, (_CurrentFilter.UniqueID.ToString & ".xml"))
                End If

                _CurrentFilter.SaveToFile()
            Catch ex As Exception
                MessageBox.Show("Error saving filter to file: " & ex.Message, "Error Saving Filter", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try

            ' The saved working copy becomes the result, and DialogResult True then closes the
            ' dialog.
            Me.SelectedFilter = _CurrentFilter
            Me.DialogResult = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the filter and hands it to EditFilterDialog unsaved, so saving is left to that
    ''' dialog. If BuildFilter fails, the simple editor simply stays open.
    ''' </summary>
    Private Sub SwitchToAdvanced()
        If BuildFilter() Then

            Dim EditDialog As New EditFilterDialog
            EditDialog.Domain = Me.Domain
            EditDialog.Username = Me.Username
            EditDialog.Password = Me.Password
            EditDialog.SelectedFilter = _CurrentFilter
            EditDialog.Owner = Me
            'Make our self invisible (parent needs to be visible to make a child invisible)
            Me.Opacity = 0

            ' Both outcomes set DialogResult and close this dialog, so cancelling the advanced
            ' editor also cancels the whole edit. Only a successful advanced edit replaces
            ' SelectedFilter.
            If EditDialog.ShowDialog Then
                Me.SelectedFilter = EditDialog.SelectedFilter
                Me.DialogResult = True
            Else
                Me.DialogResult = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the permission picker with the current selection and options. On OK both fields and
    ''' the label are updated; on cancel nothing changes.
    ''' </summary>
    Private Sub SelectPermissionsBtn_Click(sender As Object, e As RoutedEventArgs) Handles SelectPermissionsBtn.Click
        Dim dialog As New EnterPermissionDialog
        dialog.Options = _SelectedPermissionOptions
        dialog.SelectedPermission = _SelectedPermission
        dialog.Domain = Domain
        dialog.Username = Username
        dialog.Password = Password

        If dialog.ShowDialog Then
            _SelectedPermission = dialog.SelectedPermission
            _SelectedPermissionOptions = dialog.Options
            ' The label shows only the permission's display text, not its options.
            PermissionLbl.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterExpectedValueType.IndividualPermissionType, _SelectedPermission)
        End If
    End Sub

    ''' <summary>
    ''' All group members implies direct members, so ticking it ticks DirectGroupsChk too, but
    ''' unticking it leaves DirectGroupsChk as it is. The IsLoaded check skips Checked events raised
    ''' before the window has loaded.
    ''' </summary>
    Private Sub AllGroupsChk_Checked(sender As Object, e As RoutedEventArgs) Handles AllGroupsChk.Checked
        If Me.IsLoaded Then
            DirectGroupsChk.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Ticking the option clears the placeholder so the user can type an account. Any other text is
    ''' kept as it is.
    ''' </summary>
    Private Sub PermissionPrincipalChk_Checked(sender As Object, e As RoutedEventArgs) Handles PermissionPrincipalChk.Checked
        If Me.IsLoaded Then
            If PermissionsAccountBox.Text = "DOMAIN\Username or DOMAIN\GroupName" Then
                PermissionsAccountBox.Clear()
            End If
        End If
    End Sub
End Class
