' Shows one fixed help text, picked by the Subject property, with a close button and a link
' handler that opens a video page in the browser. Subject must be set before the window loads,
' because the Loaded handler reads it once to choose the title and text. Any subject without its
' own case shows "Unknown" with the title from the markup. That includes None, AdvancedFilters and
' QuickFiltersOrAdvancedFilters.
Imports System.Windows

Public Class HelpWindow

#Region " Enums "

    ''' <summary>
    ''' Selects which help text Loaded shows; None is the value of an unset Subject, since enum
    ''' fields start at zero.
    ''' </summary>
    Public Enum HelpSubject

        None

        FiltersSummary
        AdvancedFilters
        QuickFiltersOrAdvancedFilters
        ExplicitPermissionsOnly

    End Enum

#End Region

#Region " Properties "

    ''' <summary>
    ''' Backing field for Subject; stays None unless a caller assigns a value before the window
    ''' loads.
    ''' </summary>
    Private _Subject As HelpSubject
    Public Property Subject As HelpSubject
        Get
            Return _Subject
        End Get
        Set(value As HelpSubject)
            _Subject = value
        End Set
    End Property

#End Region

#Region " Events Procedures "

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ' Each handled case sets both the in-window heading and the window caption to the same
        ' string, so the two always match.
        Select Case Subject

            Case HelpSubject.FiltersSummary
                Me.TitleLbl.Text = "Help - Filters"
                Me.Title = "Help - Filters"
                ' Two headed paragraphs joined with blank lines: the object filter drops a whole
                ' object with all its permissions, while the permission filter drops single
                ' entries only on objects that passed the object filter.
                Me.HelpLbl.Text = "Object Filter:" & vbCrLf & _
                                  "If an Active Directory object does not match this filter then it will be excluded from the report results and therefore so will all of the permissions on it. This type of filter allows you to filter based on object properties (such as the type of object, or whether or not it inherits permissions, etc) and also allows you to filter on the full list of permissions on an object, for example only including objects where a specific account has not been used in any of the permissions on that object" & _
                                  vbCrLf & _
                                  vbCrLf & _
                                  "Permission Filter:" & vbCrLf & _
                                  "If an Active Directory object has not been excluded by the object filter (explained above), then each of the permission entries on it will be checked against this filter to determine if they should be included in the results. If a permission entry does not match this filter then that permission entry will be excluded from the results but other permissions on the object will still be included (as long as the object has not been excluded by the object filter). This type of filter is useful for including or excluding specific types of permissions, such as excluding all inherited permissions or only showing permissions where a specific user is being allowed to perform a specific permission"

            Case HelpSubject.ExplicitPermissionsOnly
                Me.TitleLbl.Text = "Help - Specific Permission Only"
                Me.Title = "Help - Specific Permission Only"
                ' Explains default matching, where broader rights or property sets that include
                ' the requested permission count as matches, against the option that accepts only
                ' the exact permission.
                Me.HelpLbl.Text = "When you use a filter to find permissions, by default AD Permissions Reporter will class a permission entry as matching the filter if the permission being granted exactly matches your criteria but also if the permission being granted indirectly matches your criteria because it contains a 'greater' permission that includes your specific permission. " & _
                                  "For example, if a permission entry is granting the Full Control permission then the entry will be classed as a match to your filter regardless of the permission you specified (because Full Control grants all possible permissions), or for example if the permission being granted is Read All Properties then the permission entry would match your filter if you had specified ""Read GivenName Property"" (or any other property) because Read All Properties indirectly grants permission to read the property that you specified. " & _
                                  "By default the application will also check Property Sets and will class a permission entry as matching the filter if it is granting permission to read/write a property set that contains the property you have specified." & _
                                  vbCrLf & _
                                  vbCrLf & _
                                  "However, if you enable the option to ""Only find entries where this specific permission is set"" then AD Permissions Reporter will only class a permission entry as matching your filter if it is exactly the permission that you specified. So if the permission being granted was Create All Child Objects then this would NOT match your filter item of ""Create Computer Child Objects"" even though in reality that permission is being indirectly granted."

            ' Only the body text changes here; TitleLbl and Title keep whatever values the markup
            ' gives them.
            Case Else
                Me.HelpLbl.Text = "Unknown"

        End Select

    End Sub

    Private Sub CloseBtn_Click(sender As Object, e As RoutedEventArgs) Handles CloseBtn.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only when attached to a click elsewhere, such as in the
    ''' window markup.
    ''' </summary>
    Private Sub VideoLnk_Click(sender As Object, e As RoutedEventArgs)

        Try
            ' Passing a web address to Process.Start hands it to the shell, which opens it in the
            ' default browser.
            Process.Start("http://www.reporter-vendor.example/Software/ADPermissionsReporter/Videos.html")
        Catch ex As Exception
            ' Any launch failure is caught here, and the warning repeats the address so the user
            ' can open it by hand; the exception text is trimmed before it is joined into the
            ' message.
            MessageBox.Show("Error launching web browser: " & ex.Message.Trim & vbCrLf & vbCrLf & _
                            "Please manually launch your browser and navigate to http://www.reporter-vendor.example/Software/ADPermissionsReporter/Videos.html", _
                            "Error Launching Browser", _
                            MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try

    End Sub

#End Region

End Class
