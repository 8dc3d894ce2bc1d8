' Collects the report options chosen in the main ribbon window into a ReportSettings object for
' the permissions reporter, and keeps the window's state for results, remembered object paths,
' domains and error tallies. GetCurrentSettings checks the user's input and stops at the first
' problem it finds: it shows a message box and returns Nothing, so callers must treat Nothing as a
' cancelled request. Credentials and the filter are not read from controls. They are copied from
' the shared _CurrentReportSettings field, so that field must hold them before settings are built.
Imports System.IO
Imports Prinovan.ActiveDirectory.Permissions
Imports Prinovan.WpfCommon
Imports System.Runtime.InteropServices
Imports Infragistics.Windows
Imports Infragistics.Windows.Ribbon
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports Prinovan.Updater
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows

Partial Public Class MainWindow
    Inherits XamRibbonWindow

#Region "Variables"
    Private _TreeResults As New ObservableCollection(Of ResultsTreeItem)
    Private _Reporter As New Prinovan.ActiveDirectory.Permissions.PermissionsReporter
    Private _RememberedObjectPathsList As New Prinovan.WpfCommon.SortableObservableCollection(Of String)
    Private _DomainList As New ObservableCollection(Of String)
    ''' <summary>
    ''' Supplies the username, password and filter that GetCurrentSettings copies into each new
    ''' settings object; its other values are not read there.
    ''' </summary>
    Private _CurrentReportSettings As New Prinovan.ActiveDirectory.Permissions.ReportSettings
    Private _CurrentResultsReportSettings As Prinovan.ActiveDirectory.Permissions.ReportSettings
    Private _ResultsSet As Prinovan.ActiveDirectory.Permissions.ResultSet
    Private _ErrorList As New ObservableCollection(Of ErrorDetailItem)
    Private _ErrorCount As Integer = 0
    Private _WarningCount As Integer = 0
    Private _ProgramChangingUpdateChk As Boolean = False
    Private _LoadTableViewCancelled As Boolean = False
    Private _LoadTableViewInProgress As Boolean = False
    ' remember the column that was last clicked
    Private _LastColumnClicked As GridViewColumnHeader = Nothing
    ' remember the direction that the list was last sorted
    Private _LastDirection As ListSortDirection = ListSortDirection.Ascending
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ' returns the total number of errors and warnings
    Private ReadOnly Property TotalErrorCount As Integer
        Get
            ' Warnings count toward the total along with errors, so 3 errors and 2 warnings give
            ' 5.
            Return _ErrorCount + _WarningCount
        End Get
    End Property

    ' Constructs the report settings for a report based on the current settings in the window
    ' Returns nothing if the user's given settings are not valid
    Private Function GetCurrentSettings() As ReportSettings
        ' A domain name is required unless the custom naming context root is chosen, which names
        ' its target by LDAP server and path instead.
        If Not CustomRootRadio.IsChecked AndAlso String.IsNullOrEmpty(DomainCombo.Text) Then
            MessageBox.Show("Please select the name of the domain that you would like to report permissions from", "No Domain Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return Nothing
        End If

        ' An object path is needed only when the domain-objects report starts at a specific object
        ' rather than at the domain itself.
        If DomainObjectsRadio.IsChecked AndAlso SpecificObjectRadio.IsChecked AndAlso String.IsNullOrEmpty(SpecificObjectPathCombo.Text) Then
            MessageBox.Show("Please specify the path of the object that you would like to start the permissions report from, or select to use the domain as the root of the report", "No Object Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return Nothing
        End If

        If CustomRootRadio.IsChecked AndAlso String.IsNullOrEmpty(CustomPathCombo.Text) Then
            MessageBox.Show("Please specify the custom naming context that you would like to report permissions for. If the object that you want to report permissions for is an object in an Active Directory domain then select the Domain Objects report type instead of Custom", "No Custom Naming Context Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return Nothing
        End If

        ' The checks above cover only empty fields. The child level limit is validated further
        ' down, so a message box can still appear and Nothing be returned after this point.
        Dim S As New ReportSettings
        S.Domain = DomainCombo.Text
        S.Username = _CurrentReportSettings.Username
        S.Password = _CurrentReportSettings.Password
        ' Root types are tested in the order GPO, custom, then domain, so the first checked radio
        ' wins. A GPO report sets no root path or child-object limits.
        If GroupPolicyRadio.IsChecked = True Then
            S.RootType = ReportSettings.ReportRootType.GPO
        ElseIf CustomRootRadio.IsChecked = True Then
            S.RootType = ReportSettings.ReportRootType.Custom
            S.LdapServer = CustomLdapServerBox.Text
            S.RootDn = CustomPathCombo.Text
            If CustomDoNotIncludeChildRadio.IsChecked = True Then
                S.DoNotIncludeChildObjects = True
            ElseIf CustomOnlyIncludeChildLevelRadio.IsChecked = True Then
                S.ExcludeChildrenAfterLevel = True
                ' IsNumeric accepts decimals and CInt then rounds them, so an entry of 2.7 gives a
                ' limit of 3.
                If String.IsNullOrWhiteSpace(CustomMaxSubLevelBox.Text) OrElse Not IsNumeric(CustomMaxSubLevelBox.Text) Then
                    MessageBox.Show("Please enter the number of levels of child objects you would like the report to include, or select to include/exclude all child objects", "Invalid Child Level Limit Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return Nothing
                Else
                    S.ChildLevelLimit = CInt(CustomMaxSubLevelBox.Text)
                End If

            End If
        Else
            ' Domain is the fallback when neither group policy nor custom is checked.
            S.RootType = ReportSettings.ReportRootType.Domain
            ' When the domain itself is the root, RootDn is left unset and no child-object options
            ' are read.
            If SpecificObjectRadio.IsChecked = True Then
                S.RootDn = SpecificObjectPathCombo.Text
                If DoNotIncludeChildObjectsRadio.IsChecked = True Then
                    S.DoNotIncludeChildObjects = True
                ElseIf OnlyIncludeChildLevelRadio.IsChecked = True Then
                    S.ExcludeChildrenAfterLevel = True
                    If String.IsNullOrWhiteSpace(MaxChildLimitBox.Text) OrElse Not IsNumeric(MaxChildLimitBox.Text) Then
                        MessageBox.Show("Please enter the number of levels of child objects you would like the report to include, or select to include/exclude all child objects", "Invalid Child Level Limit Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Return Nothing
                    Else
                        S.ChildLevelLimit = CInt(MaxChildLimitBox.Text)
                    End If

                End If
            End If
        End If

        ' These options are read for every root type.
        S.GetOwners = CBool(GetOwnersChk.IsChecked)
        S.GetDisplayNames = CBool(GetDisplayNamesChk.IsChecked)
        S.GetDirectMembers = CBool(GetGroupMembersChk.IsChecked)
        ' Nested membership is read only when direct members are requested. Otherwise
        ' GetNestedMembers keeps the value a new ReportSettings starts with.
        If S.GetDirectMembers = True Then
            S.GetNestedMembers = CBool(GetNestedGroupMembersChk.IsChecked)
        End If
        S.GetPrimaryMembers = CBool(GetPrimaryGroupMembersChk.IsChecked)
        ' The filter has no control in this window. It carries over whatever was last stored in
        ' _CurrentReportSettings.
        S.Filter = _CurrentReportSettings.Filter

        Return S
    End Function

End Class
