Imports System.IO
Imports System.Windows
Imports Prinovan.ActiveDirectory.Permissions

''' <summary>
''' Program-wide state: the edition, the user's options and the remembered domains, usernames and
''' object paths. Everything is kept under SettingsEditor.SettingsPath, which must be set before
''' LoadSettings is called.
''' </summary>
Public Module Core

    Private ReadOnly _DataPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Prinovan", "ADPermissionsReporter")

    ''' <summary>
    ''' Set at start-up from the installed product key.
    ''' </summary>
    Public Property Activated As Boolean
    Public Property EditionDisplayName As String = "Free Edition"

    ''' <summary>
    ''' Folder holding one XML file per saved filter.
    ''' </summary>
    Public ReadOnly Property FilterPath As String = Path.Combine(_DataPath, "Filters")
    Public ReadOnly Property LogPath As String = Path.Combine(_DataPath, "ADPR DEBUG LOG.txt")

    Public Property DebugEnabled As Boolean
    Public Property ThrottleCpu As Boolean
    Public Property CacheGroupMembers As Boolean = True
    Public Property CacheAccountDetails As Boolean = True
    Public Property CheckForUpdatesOnLaunch As Boolean
    Public Property DefaultReportSettingsFile As String = String.Empty
    Public Property LeafObjectsInSeparateTreeNode As Boolean
    Public Property PermissionsInSeparateTreeNode As Boolean

    Public Property RememberedDomains As New List(Of String)
    Public Property RememberedUsernames As New List(Of String)
    ''' <summary>
    ''' Keyed by the lower-cased domain name.
    ''' </summary>
    Public Property RememberedPathsByDomain As New Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Returns True when the product is activated. Otherwise tells the user that the feature
    ''' belongs to the Standard Edition and returns False, so callers only need to stop.
    ''' </summary>
    Public Function CheckActivation() As Boolean
        If Activated Then Return True

        MessageBox.Show("This feature is only available in the Standard Edition of AD Permissions Reporter. " &
                        "To purchase the Standard Edition or enter your product key, use the Upgrade tab.",
                        "Standard Edition Feature", MessageBoxButton.OK, MessageBoxImage.Information)
        Return False
    End Function

    Public Sub LoadSettings()
        DebugEnabled = If(SettingsEditor.ReadBooleanValue("DebugEnabled"), False)
        ThrottleCpu = If(SettingsEditor.ReadBooleanValue("ThrottleCpu"), False)
        CheckForUpdatesOnLaunch = If(SettingsEditor.ReadBooleanValue("CheckForUpdates"), False)
        LeafObjectsInSeparateTreeNode = If(SettingsEditor.ReadBooleanValue("LeafObjectsInSeparateTreeNode"), False)
        PermissionsInSeparateTreeNode = If(SettingsEditor.ReadBooleanValue("PermissionsInSeparateTreeNode"), False)
        DefaultReportSettingsFile = If(SettingsEditor.ReadStringValue("DefaultReportSettingsFile"), String.Empty)

        RememberedDomains = SettingsEditor.ReadMultiValue("RememberedDomains")
        RememberedUsernames = SettingsEditor.ReadMultiValue("RememberedUsernames")

        ' Paths are stored as "domain|path"; a domain name cannot hold the separator.
        RememberedPathsByDomain.Clear()
        For Each entry In SettingsEditor.ReadMultiValue("RememberedPaths")
            Dim separator = entry.IndexOf("|"c)
            If separator > 0 Then AddPathToRememberedList(entry.Substring(0, separator), entry.Substring(separator + 1))
        Next
    End Sub

    ''' <summary>
    ''' Saves the options set in the Options window. The update check option is saved by the
    ''' main window's checkbox as "CheckForUpdates".
    ''' </summary>
    Public Sub SaveSettings()
        SettingsEditor.SaveSingleValue("DebugEnabled", DebugEnabled)
        SettingsEditor.SaveSingleValue("ThrottleCpu", ThrottleCpu)
        SettingsEditor.SaveSingleValue("LeafObjectsInSeparateTreeNode", LeafObjectsInSeparateTreeNode)
        SettingsEditor.SaveSingleValue("PermissionsInSeparateTreeNode", PermissionsInSeparateTreeNode)
        SettingsEditor.SaveSingleValue("DefaultReportSettingsFile", DefaultReportSettingsFile)
    End Sub

    ''' <summary>
    ''' Returns True if the path was not yet remembered for the domain and has been added.
    ''' </summary>
    Public Function AddPathToRememberedList(Domain As String, ObjectPath As String) As Boolean
        Dim key = Domain.ToLower
        If Not RememberedPathsByDomain.ContainsKey(key) Then RememberedPathsByDomain(key) = New List(Of String)
        If RememberedPathsByDomain(key).Contains(ObjectPath, StringComparer.OrdinalIgnoreCase) Then Return False

        RememberedPathsByDomain(key).Add(ObjectPath)
        Return True
    End Function

    Public Sub SaveRememberedPaths()
        Dim entries As New List(Of String)
        For Each domainPaths In RememberedPathsByDomain
            For Each objectPath In domainPaths.Value
                entries.Add(domainPaths.Key & "|" & objectPath)
            Next
        Next
        SettingsEditor.SaveMultiValue("RememberedPaths", entries)
    End Sub

    Public Sub SaveRememberedDomains()
        SettingsEditor.SaveMultiValue("RememberedDomains", RememberedDomains)
    End Sub

    Public Sub SaveRememberedUsernames()
        SettingsEditor.SaveMultiValue("RememberedUsernames", RememberedUsernames)
    End Sub

End Module
