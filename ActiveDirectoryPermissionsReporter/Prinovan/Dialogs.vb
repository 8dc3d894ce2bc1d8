Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Global.Prinovan.ActiveDirectory.Dialogs

    ''' <summary>
    ''' An account found by SelectAdObjectDialog.
    ''' </summary>
    Public Class AccountInfo
        ''' <summary>
        ''' Set by FindAccounts to the sAMAccountName when the result has one, and otherwise to its
        ''' cn.
        ''' </summary>
        Public Property PrincipalName As String
        ''' <summary>
        ''' Stays empty for well-known principals, because FindAccounts only looks up the NetBIOS
        ''' name for other object types.
        ''' </summary>
        Public Property NetbiosDomainName As String
        ''' <summary>
        ''' The string form of the objectSid bytes, as SecurityIdentifier.Value gives it, or empty
        ''' when the result carried no objectSid.
        ''' </summary>
        Public Property SidStringForm As String
        Public Property DistinguishedName As String

        Public Overrides Function ToString() As String
            ' The results list has no DisplayMemberPath, so this text is what each row shows. For
            ' example, NetBIOS name "CORP", principal "svc01" and DN "CN=svc01,DC=corp" give
            ' "CORP\svc01  (CN=svc01,DC=corp)". With no NetBIOS name, the backslash prefix is
            ' dropped.
            Return If(String.IsNullOrEmpty(NetbiosDomainName), PrincipalName, NetbiosDomainName & "\" & PrincipalName) & "  (" & DistinguishedName & ")"
        End Function
    End Class

    ''' <summary>
    ''' Searches a domain for accounts of one of the allowed types whose name contains the text
    ''' entered, and returns the accounts chosen in SelectedAccounts.
    ''' </summary>
    Public Class SelectAdObjectDialog
        Inherits Window

        ''' <summary>
        ''' Read in Dialog_Loaded to choose Single or Extended selection for the results list.
        ''' </summary>
        Public Property SelectSingleAccount As Boolean
        ''' <summary>
        ''' Fills the object type combo in list order, each item paired with its friendly text.
        ''' </summary>
        Public Property AllowedTypes As New List(Of DomainInfo.AdObjectType)
        Public Property AllowDomainChange As Boolean
        Public Property DefaultDomain As String
        Public Property Username As String
        Public Property Password As String
        ''' <summary>
        ''' If this type is not in AllowedTypes, Dialog_Loaded falls back to the first allowed type.
        ''' </summary>
        Public Property DefaultObjectTypeSelection As DomainInfo.AdObjectType
        ''' <summary>
        ''' Replaced on each accepted OK. It should be read after the dialog returns True.
        ''' </summary>
        Public ReadOnly Property SelectedAccounts As New List(Of AccountInfo)

        Private ReadOnly _DomainBox As New TextBox With {.Margin = New Thickness(0, 2, 0, 6)}
        ''' <summary>
        ''' Items are KeyValuePairs: the Value text is shown, and the Key, the object type, comes
        ''' back as SelectedValue.
        ''' </summary>
        Private ReadOnly _TypeCombo As New ComboBox With {.Margin = New Thickness(0, 2, 0, 6), .DisplayMemberPath = "Value", .SelectedValuePath = "Key"}
        Private ReadOnly _NameBox As New TextBox With {.Margin = New Thickness(0, 0, 6, 0)}
        Private ReadOnly _ResultsList As New ListBox With {.Margin = New Thickness(0, 8, 0, 8)}

        Public Sub New()
            Title = "Select Account"
            Width = 520
            Height = 460
            WindowStartupLocation = WindowStartupLocation.CenterOwner

            ' IsDefault makes Enter run a search rather than accept. IsCancel lets Escape close
            ' the dialog without a result.
            Dim searchBtn As New Button With {.Content = "Search", .Width = 75, .IsDefault = True}
            Dim okBtn As New Button With {.Content = "OK", .Width = 75, .Margin = New Thickness(0, 0, 6, 0)}
            Dim cancelBtn As New Button With {.Content = "Cancel", .Width = 75, .IsCancel = True}
            AddHandler searchBtn.Click, AddressOf SearchBtn_Click
            AddHandler okBtn.Click, AddressOf OKBtn_Click
            ' A double-click in the list goes through the same check as OK, so double-clicking
            ' empty space just shows the prompt.
            AddHandler _ResultsList.MouseDoubleClick, AddressOf OKBtn_Click

            Dim nameRow As New DockPanel
            ' The button is docked right and added before the name box, so the name box, as the
            ' last child, fills the remaining width.
            DockPanel.SetDock(searchBtn, Dock.Right)
            nameRow.Children.Add(searchBtn)
            nameRow.Children.Add(_NameBox)

            Dim top As New StackPanel
            top.Children.Add(New TextBlock With {.Text = "Domain:"})
            top.Children.Add(_DomainBox)
            top.Children.Add(New TextBlock With {.Text = "Object type:"})
            top.Children.Add(_TypeCombo)
            top.Children.Add(New TextBlock With {.Text = "Name contains:"})
            top.Children.Add(nameRow)

            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(okBtn)
            buttons.Children.Add(cancelBtn)

            Dim panel As New DockPanel With {.Margin = New Thickness(10)}
            DockPanel.SetDock(top, Dock.Top)
            DockPanel.SetDock(buttons, Dock.Bottom)
            panel.Children.Add(top)
            panel.Children.Add(buttons)
            ' Added last so the results list fills the space between the top fields and the bottom
            ' buttons.
            panel.Children.Add(_ResultsList)
            Content = panel
        End Sub

        ''' <summary>
        ''' The public properties are only read here, so they must be set before the dialog is
        ''' shown.
        ''' </summary>
        Private Sub Dialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            _DomainBox.Text = DefaultDomain
            _DomainBox.IsEnabled = AllowDomainChange
            _ResultsList.SelectionMode = If(SelectSingleAccount, SelectionMode.Single, SelectionMode.Extended)
            _TypeCombo.ItemsSource = AllowedTypes.Select(Function(t) New KeyValuePair(Of DomainInfo.AdObjectType, String)(t, DomainInfo.GetFriendlyObjectTypeText(t))).ToList
            _TypeCombo.SelectedValue = DefaultObjectTypeSelection
            ' Catches a default that matched no item, so a type is selected whenever the combo has
            ' items.
            If _TypeCombo.SelectedIndex < 0 Then _TypeCombo.SelectedIndex = 0
            _NameBox.Focus()
        End Sub

        Private Sub SearchBtn_Click(sender As Object, e As RoutedEventArgs)
            ' The name may be blank; the search then lists every account of the chosen type.
            If _TypeCombo.SelectedItem Is Nothing OrElse String.IsNullOrWhiteSpace(_DomainBox.Text) Then
                MessageBox.Show("Please enter a domain and choose an object type", "Nothing To Search", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

            Try
                Mouse.OverrideCursor = Cursors.Wait
                ' The search runs on the UI thread, so the window waits, under the wait cursor,
                ' until it finishes.
                _ResultsList.ItemsSource = FindAccounts(_DomainBox.Text.Trim, CType(_TypeCombo.SelectedValue, DomainInfo.AdObjectType), _NameBox.Text.Trim)
            Catch ex As Exception
                MessageBox.Show("Error searching the domain: " & ex.Message, "Search Failed", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                ' Runs on success and on error, so the wait cursor never stays on.
                Mouse.OverrideCursor = Nothing
            End Try
        End Sub

        Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs)
            If _ResultsList.SelectedItems.Count = 0 Then
                MessageBox.Show("Please search for an account and select it", "No Account Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

            ' Cleared first so the list holds only the current selection.
            SelectedAccounts.Clear()
            ' The Cast works because ItemsSource is always a List(Of AccountInfo) from
            ' FindAccounts.
            SelectedAccounts.AddRange(_ResultsList.SelectedItems.Cast(Of AccountInfo))
            ' Setting DialogResult closes a window opened with ShowDialog and returns True to the
            ' caller.
            DialogResult = True
        End Sub

        Private Function FindAccounts(Domain As String, ObjectType As DomainInfo.AdObjectType, NameText As String) As List(Of AccountInfo)
            ' One domain controller is chosen and used for every read below, so all the searches
            ' see the same server.
            Dim server = DomainInfo.GetSingleDomainController(Domain, Username, Password)
            ' The domain DN is derived from the DNS name text rather than read from the server.
            Dim domainDn = SelectContainerDialog.GetDomainDn(Domain)
            Dim configDn As String
            Using rootDse = SelectContainerDialog.OpenEntry(server, "rootDSE", Username, Password)
                ' The configuration naming context read from this server's rootDSE locates both
                ' the Partitions and the well-known principals containers.
                configDn = CStr(rootDse.Properties("configurationNamingContext").Value)
            End Using

            ' Well-known principals such as Everyone are kept in the configuration partition and
            ' belong to no domain. Domain accounts take the domain's NetBIOS name.
            Dim searchBase = domainDn
            Dim netbiosName = String.Empty
            If ObjectType = DomainInfo.AdObjectType.WellKnownSecurityPrincipal Then
                ' For well-known principals, the search moves out of the domain into this
                ' configuration container.
                searchBase = "CN=WellKnown Security Principals," & configDn
            Else
                ' The crossRef whose nCName equals the domain DN carries the domain's NetBIOS
                ' name. If none matches, netbiosName stays empty.
                For Each crossRef In Search(server, "CN=Partitions," & configDn, "(&(objectClass=crossRef)(nCName=" & domainDn & "))", "nETBIOSName")
                    If crossRef.Properties.Contains("nETBIOSName") Then netbiosName = CStr(crossRef.Properties("nETBIOSName")(0))
                Next
            End If

            ' Escapes LDAP filter metacharacters so typed text is matched literally. The backslash
            ' is replaced first so the backslashes added by the later escapes are not escaped
            ' again. For example, "a(b" becomes "a\28b".
            Dim escapedName = NameText.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29")
            ' Substring match on either cn or sAMAccountName. With empty text no name clause is
            ' added, so the filter matches by class alone.
            Dim nameFilter = If(escapedName.Length = 0, String.Empty, "(|(cn=*" & escapedName & "*)(sAMAccountName=*" & escapedName & "*))")

            Dim accounts As New List(Of AccountInfo)
            ' For User and "adm", the filter is
            ' "(&(&(objectClass=user)(!(objectClass=computer)))(|(cn=*adm*)(sAMAccountName=*adm*)))".
            For Each result In Search(server, searchBase, "(&" & GetClassFilter(ObjectType) & nameFilter & ")", "distinguishedName", "sAMAccountName", "cn", "objectSid")
                accounts.Add(New AccountInfo With {
                    .DistinguishedName = CStr(result.Properties("distinguishedName")(0)),
                    .PrincipalName = CStr(If(result.Properties.Contains("sAMAccountName"), result.Properties("sAMAccountName")(0), result.Properties("cn")(0))),
                    .NetbiosDomainName = netbiosName,
                    .SidStringForm = If(result.Properties.Contains("objectSid"), New SecurityIdentifier(CType(result.Properties("objectSid")(0), Byte()), 0).Value, String.Empty)})
            Next
            Return accounts
        End Function

        ''' <summary>
        ''' Results are gathered into a list so that the root entry, searcher and result collection
        ''' can all be disposed before returning.
        ''' </summary>
        Private Function Search(Server As String, BaseDn As String, Filter As String, ParamArray PropertiesToLoad As String()) As List(Of SearchResult)
            Dim found As New List(Of SearchResult)
            Using root = SelectContainerDialog.OpenEntry(Server, BaseDn, Username, Password), searcher As New DirectorySearcher(root)
                searcher.Filter = Filter
                ' A nonzero PageSize turns on paged searching, so results beyond a server's
                ' per-query limit still arrive, page by page.
                searcher.PageSize = 1000
                ' Only the listed attributes are loaded. Callers must read only these, or name any
                ' others they need here.
                searcher.PropertiesToLoad.AddRange(PropertiesToLoad)
                Using results = searcher.FindAll
                    For Each result As SearchResult In results
                        found.Add(result)
                    Next
                End Using
            End Using
            Return found
        End Function

        Private Shared Function GetClassFilter(ObjectType As DomainInfo.AdObjectType) As String
            Select Case ObjectType
                Case DomainInfo.AdObjectType.User
                    ' Computer objects also carry objectClass user, so they are excluded to leave
                    ' only user accounts.
                    Return "(&(objectClass=user)(!(objectClass=computer)))"
                Case DomainInfo.AdObjectType.Computer, DomainInfo.AdObjectType.DomainComputers
                    Return "(objectClass=computer)"
                Case DomainInfo.AdObjectType.WindowsGroup, DomainInfo.AdObjectType.UsersGroup, DomainInfo.AdObjectType.DomainUsersGroup, DomainInfo.AdObjectType.ComputerGroup
                    Return "(objectClass=group)"
                Case DomainInfo.AdObjectType.Service, DomainInfo.AdObjectType.ManagedServiceAccount, DomainInfo.AdObjectType.GroupManagedServiceAccount
                    ' Service and both managed account types share one filter covering either
                    ' managed account class.
                    Return "(|(objectClass=msDS-ManagedServiceAccount)(objectClass=msDS-GroupManagedServiceAccount))"
                Case DomainInfo.AdObjectType.ForeignSecurityPrincipal, DomainInfo.AdObjectType.WellKnownSecurityPrincipal
                    ' Both types share this class filter. For well-known principals, FindAccounts
                    ' also changes the search base.
                    Return "(objectClass=foreignSecurityPrincipal)"
                Case Else
                    ' Any other type matches every object that has a SID.
                    Return "(objectSid=*)"
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Browses the OUs and containers of a domain, starting from the domain itself, and returns
    ''' the distinguished name of the one chosen in SelectedContainer.
    ''' </summary>
    Public Class SelectContainerDialog
        Inherits Window

        ''' <summary>
        ''' One container is chosen at a time.
        ''' </summary>
        Public Property AllowMultipleSelections As Boolean
        Public Property DomainName As String
        Public Property Username As String
        Public Property Password As String
        ''' <summary>
        ''' When False, a "/" in SelectedContainer is escaped as "\/" for use in an ADSI path.
        ''' </summary>
        Public Property DoNotEscapeAdsiChars As Boolean
        Public Property SelectedContainer As String

        ''' <summary>
        ''' Compared case-insensitively to SchemaClassName; only children of these classes become
        ''' tree nodes, so leaf objects are never listed.
        ''' </summary>
        Private Shared ReadOnly _ContainerClasses As String() = {"organizationalUnit", "container", "builtinDomain"}
        Private ReadOnly _Tree As New TreeView With {.Margin = New Thickness(0, 0, 0, 8)}
        ''' <summary>
        ''' Set once in Dialog_Loaded and reused for every node read, so all reads go to one domain
        ''' controller.
        ''' </summary>
        Private _Server As String

        Public Sub New()
            Title = "Select Container"
            Width = 420
            Height = 480
            WindowStartupLocation = WindowStartupLocation.CenterOwner

            Dim okBtn As New Button With {.Content = "OK", .Width = 75, .IsDefault = True, .Margin = New Thickness(0, 0, 6, 0)}
            Dim cancelBtn As New Button With {.Content = "Cancel", .Width = 75, .IsCancel = True}
            AddHandler okBtn.Click, AddressOf OKBtn_Click

            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(okBtn)
            buttons.Children.Add(cancelBtn)

            Dim panel As New DockPanel With {.Margin = New Thickness(10)}
            DockPanel.SetDock(buttons, Dock.Bottom)
            panel.Children.Add(buttons)
            panel.Children.Add(_Tree)
            Content = panel
        End Sub

        ''' <summary>
        ''' If finding a domain controller fails, the tree stays empty and OK only shows the
        ''' selection prompt.
        ''' </summary>
        Private Sub Dialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            Try
                Mouse.OverrideCursor = Cursors.Wait
                _Server = DomainInfo.GetSingleDomainController(DomainName, Username, Password)
                Dim root = CreateNode(GetDomainDn(DomainName), DomainName)
                _Tree.Items.Add(root)
                ' Expanding the root raises Expanded at once, so its children are read as the
                ' dialog opens.
                root.IsExpanded = True
            Catch ex As Exception
                MessageBox.Show("Error connecting to domain " & DomainName & ": " & ex.Message, "Error Browsing Domain", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                Mouse.OverrideCursor = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' A node's children are read when it is first expanded; until then it holds a
        ''' placeholder so that it can be expanded.
        ''' </summary>
        Private Function CreateNode(Dn As String, Name As String) As TreeViewItem
            Dim node As New TreeViewItem With {.Header = Name, .Tag = Dn}
            ' This string marks an unread node. Node_Expanded looks for exactly one String item.
            node.Items.Add("Loading...")
            AddHandler node.Expanded, AddressOf Node_Expanded
            Return node
        End Function

        Private Sub Node_Expanded(sender As Object, e As RoutedEventArgs)
            Dim node = DirectCast(sender, TreeViewItem)
            ' Expanded bubbles, so expanding a child also raises it on each ancestor; the
            ' OriginalSource test ignores those. The placeholder test reads a node only once.
            ' After a failed read the node stays empty and is not read again.
            If e.OriginalSource IsNot node OrElse Not (node.Items.Count = 1 AndAlso TypeOf node.Items(0) Is String) Then Return

            ' The placeholder is removed before reading, so a failure leaves no "Loading..." item
            ' behind.
            node.Items.Clear()
            Try
                Mouse.OverrideCursor = Cursors.Wait
                Using entry = OpenEntry(_Server, CStr(node.Tag), Username, Password)
                    For Each child As DirectoryEntry In entry.Children
                        ' Each child entry is disposed once its class, DN and name have been read.
                        Using child
                            If _ContainerClasses.Contains(child.SchemaClassName, StringComparer.OrdinalIgnoreCase) Then
                                node.Items.Add(CreateNode(CStr(child.Properties("distinguishedName").Value), CStr(child.Properties("name").Value)))
                            End If
                        End Using
                    Next
                End Using
            Catch ex As Exception
                MessageBox.Show("Error reading the contents of " & CStr(node.Tag) & ": " & ex.Message, "Error Browsing Domain", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                Mouse.OverrideCursor = Nothing
            End Try
        End Sub

        Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs)
            Dim node = TryCast(_Tree.SelectedItem, TreeViewItem)
            If node Is Nothing Then
                MessageBox.Show("Please select an OU or container", "No Container Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

            ' The Tag holds the DN that CreateNode was given.
            SelectedContainer = CStr(node.Tag)
            ' For example, "OU=A/B,DC=corp" becomes "OU=A\/B,DC=corp".
            If Not DoNotEscapeAdsiChars Then SelectedContainer = SelectedContainer.Replace("/", "\/")
            DialogResult = True
        End Sub

        ''' <summary>
        ''' "corp.example.com" gives "DC=corp,DC=example,DC=com".
        ''' </summary>
        Friend Shared Function GetDomainDn(Domain As String) As String
            ' A trailing dot is dropped first, so "corp.example.com." gives the same DN as
            ' "corp.example.com". Empty text gives just "DC=".
            Return "DC=" & Domain.TrimEnd("."c).Replace(".", ",DC=")
        End Function

        ''' <summary>
        ''' Binds to Dn on the server, with the credentials when a username is given.
        ''' </summary>
        Friend Shared Function OpenEntry(Server As String, Dn As String, Username As String, Password As String) As DirectoryEntry
            ' In an ADSI path, "/" separates the server from the DN, so any "/" inside the DN is
            ' escaped.
            Dim entry As New DirectoryEntry("LDAP://" & Server & "/" & Dn.Replace("/", "\/"))
            If Not String.IsNullOrEmpty(Username) Then
                entry.Username = Username
                entry.Password = Password
            End If
            ' Secure binding is set either way. With no username, the process's own credentials
            ' are used.
            entry.AuthenticationType = AuthenticationTypes.Secure
            Return entry
        End Function
    End Class

End Namespace
