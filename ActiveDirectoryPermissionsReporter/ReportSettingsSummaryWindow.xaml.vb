' Shows a read-only summary of the settings behind a finished permissions report and lets the user
' export those settings to an XML file. The caller must assign Report before the window loads,
' because the Loaded handler reads Report.Settings to fill the labels, radio buttons, check boxes
' and the two filter tree views. Filter conditions are wrapped in FilterTreeItem objects held in
' two observable collections that back the tree views. Any error while loading or exporting is
' reported in a message box, and the window stays open.
Imports Prinovan.ActiveDirectory.Permissions
Imports System.Collections.ObjectModel

Public Class ReportSettingsSummaryWindow

    ''' <summary>
    ''' Observable so the tree view bound to it in Window_Loaded shows conditions added after
    ''' ItemsSource is set.
    ''' </summary>
    Private _ObjectConditions As New ObservableCollection(Of FilterTreeItem)
    Private _PermissionConditions As New ObservableCollection(Of FilterTreeItem)

#Region "Properties"
    ''' <summary>
    ''' Must be set before the window is shown; a missing value makes Window_Loaded fail into its
    ''' error message box.
    ''' </summary>
    Public Property Report As ResultSet
#End Region

#Region "UI Events"
    Private Sub CancelBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        Me.Close()
    End Sub

#Region "Window Events"
    ''' <summary>
    ''' Handles the window Loaded event. Populates the form with the appropriate values from the Report
    ''' </summary>
    ''' <param name="sender">Object.</param> 
    ''' <param name="e">Routed Event arguments.</param> 
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            'Domain & Credentials Page
            Me.DomainLbl.Text = Me.Report.Settings.Domain
            ' A null or empty username is shown as "Logged on user".
            If String.IsNullOrEmpty(Me.Report.Settings.Username) Then
                Me.UsernameLbl.Text = "Logged on user"
            Else
                Me.UsernameLbl.Text = Me.Report.Settings.Username
            End If

            'Report Root Page
            Select Case Me.Report.Settings.RootType
                Case ReportSettings.ReportRootType.Domain
                    Me.DomainRadio.IsChecked = True
                    If String.IsNullOrEmpty(Me.Report.Settings.RootDn) Then
                        Me.RootLbl.Text = "Entire domain"
                    Else
                        Me.RootLbl.Text = Me.Report.Settings.RootDn
                    End If
                Case ReportSettings.ReportRootType.GPO
                    Me.GpoRadio.IsChecked = True
                    Me.RootLbl.Text = "System GPO Container"
                    ' The depth block below is skipped for GPO roots, so this selection is the one
                    ' that stays.
                    Me.AllChildrenRadio.IsChecked = True
                Case ReportSettings.ReportRootType.Custom
                    Me.CustomRadio.IsChecked = True
                    Me.RootLbl.Text = Me.Report.Settings.RootDn
            End Select

            ' For Domain and Custom roots, ExcludeChildrenAfterLevel wins over
            ' DoNotIncludeChildObjects if both are set; if neither is set, all children are shown.
            If Me.Report.Settings.RootType <> ReportSettings.ReportRootType.GPO Then
                'SGPO container only looks at permissions on the top level  item
                'Limit the depth of the report
                If Me.Report.Settings.ExcludeChildrenAfterLevel = True Then
                    ' The numeric limit is shown as text, so a limit of 3 appears as "3".
                    Me.MaxChildLimitBox.Text = Me.Report.Settings.ChildLevelLimit
                    Me.ChildLevelRadio.IsChecked = True
                ElseIf Me.Report.Settings.DoNotIncludeChildObjects = True Then
                    Me.NoChildrenRadio.IsChecked = True
                Else
                    Me.AllChildrenRadio.IsChecked = True
                End If
            End If

            'Additional Settings Page
            Me.GetDirectMembersChk.IsChecked = Me.Report.Settings.GetDirectMembers
            Me.GetDisplayNamesChk.IsChecked = Me.Report.Settings.GetDisplayNames
            Me.GetNestedMembersChk.IsChecked = Me.Report.Settings.GetNestedMembers
            Me.GetOwnersChk.IsChecked = Me.Report.Settings.GetOwners
            Me.GetPrimaryMembersChk.IsChecked = Me.Report.Settings.GetPrimaryMembers

            'Filter Page
            Me.ObjectFilterTreeView.ItemsSource = Me._ObjectConditions
            Me.PermissionFilterTreeView.ItemsSource = Me._PermissionConditions
            If Me.Report.Settings.Filter IsNot Nothing Then
                Me.FilterNameLbl.Text = Me.Report.Settings.Filter.Name
                For Each c As FilterCondition In Me.Report.Settings.Filter.ObjectConditions
                    Me._ObjectConditions.Add(New FilterTreeItem(c))
                Next
                For Each c As FilterCondition In Me.Report.Settings.Filter.PermissionConditions
                    Me._PermissionConditions.Add(New FilterTreeItem(c))
                Next

                'Update the title of each condition
                FilterTreeItem.UpdateFirstItemAndParents(Me._PermissionConditions, Nothing)
                FilterTreeItem.UpdateFirstItemAndParents(Me._ObjectConditions, Nothing)

            Else
                ' Placeholder shown when the report ran without a filter; the tree views stay
                ' empty.
                Me.FilterNameLbl.Text = "[No Filter Used]"
            End If

            'Other Details
            Me.RunByLbl.Text = Me.Report.RunBy
            Me.RunAtLbl.Text = Me.Report.RunAt.ToString()

        Catch ex As Exception
            ' An error stops population at the failing step, so controls filled earlier keep their
            ' values and later ones keep their defaults.
            MessageBox.Show("Error loading settings in to summary window: " & ex.Message, "Error Displaying Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

#End Region

#Region "Button Events"
    ''' <summary>
    ''' Exports only the report's settings, not its results, so they can be saved as XML.
    ''' </summary>
    Private Sub ExportBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ExportBtn.Click
        Try
            Dim dlg As New Microsoft.Win32.SaveFileDialog()
            dlg.Filter = "XML Files (*.xml)|*.xml"

            ' Process save file dialog box results
            If dlg.ShowDialog() = True Then
                Me.Report.Settings.SaveToFile(dlg.FileName)
                MessageBox.Show("Report settings saved to file successfully", "Export Complete", MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        Catch ex As Exception
            ' Failures from the dialog or from SaveToFile end here, and no success message is
            ' shown.
            MessageBox.Show("Error saving report settings to file: " & ex.Message, "Error Saving Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

    
End Class
