' A modal progress dialog that either loads a ResultSet from FilePath or saves Report to FilePath,
' chosen by IsExport. The caller sets these properties before showing it with ShowDialog. The file
' work runs on a background thread. Its finish handler is marshalled back to the UI thread, where
' it sets DialogResult true on success, or shows the error and sets it false. After a successful
' load the caller reads the result from Report.
Imports Prinovan.ActiveDirectory.Permissions
Imports System.Threading
Imports System.Windows

Public Class AdprLoadingWindow

    'The as yet to be loaded report
    Public Property IsExport As Boolean
    Public Property Report As ResultSet
    Public Property FilePath As String

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'Work out if its an export or not
        If IsExport Then
            Me.Title = "Exporting Report"
            Me.TitleLbl.Text = "Export Report To ADPR File"
            Me.StatusLbl.Text = "Exporting..."
            Dim tTh As New System.Threading.Thread(AddressOf ExportReport)
            ' A background thread does not keep the process alive, so closing the application
            ' mid-operation does not hang on the file work.
            tTh.IsBackground = True
            tTh.Name = "EXPORT_ADPR_THREAD"
            tTh.Start()
        Else
            'Create a new thread
            Dim tTh As New System.Threading.Thread(AddressOf LoadReport)
            tTh.IsBackground = True
            tTh.Name = "LOAD_ADPR_THREAD"
            tTh.Start()
        End If
    End Sub

    Private Sub LoadReport()
        Dim sError As String = String.Empty

        Try
            ' This overwrites Report with the loaded set, which the caller should only trust when
            ' DialogResult came back True.
            Me.Report = ResultSet.LoadReportFromFile(Me.FilePath)
        Catch ex As Exception
            sError = ex.Message
        Finally
            ' The Finally block ensures the dialog is notified on both success and failure, so it
            ' never stays open waiting forever.
            Me.LoadFinished(sError)
        End Try
    End Sub

    Private Sub LoadFinished(ErrorMessage As String)
        ' On the worker thread CheckAccess is False. Dispatcher.Invoke then re-runs this method
        ' synchronously on the UI thread, since DialogResult and MessageBox must be used there.
        If Me.Dispatcher.CheckAccess Then
            ' If Cancel has already closed the dialog, the late result is dropped rather than
            ' setting DialogResult on a window that is gone.
            If Me.IsLoaded Then
                If String.IsNullOrEmpty(ErrorMessage) Then
                    Me.DialogResult = True
                Else
                    MessageBox.Show("Error loading report from file: " & ErrorMessage, "Error Loading ADPR File", MessageBoxButton.OK, MessageBoxImage.Error)
                    Me.DialogResult = False
                End If
            End If
        Else
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf Me.LoadFinished), ErrorMessage)
        End If
    End Sub

    Private Sub ExportReport()
        Dim sError As String = String.Empty

        Try
            Me.Report.SaveToFile(Me.FilePath)
        Catch ex As Exception
            sError = ex.Message
        Finally
            Me.ExportFinished(sError)
        End Try
    End Sub

    Private Sub ExportFinished(ErrorMessage As String)
        If Me.Dispatcher.CheckAccess Then
            If Me.IsLoaded Then
                If String.IsNullOrEmpty(ErrorMessage) Then
                    Me.DialogResult = True
                Else
                    MessageBox.Show("Error saving report to file: " & ErrorMessage, "Error Saving ADPR File", MessageBoxButton.OK, MessageBoxImage.Error)
                    Me.DialogResult = False
                End If
            End If
        Else
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf Me.ExportFinished), ErrorMessage)
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        ' Setting DialogResult closes the modal dialog at once. The worker thread keeps running,
        ' and its finish handler later finds the window unloaded.
        Me.DialogResult = False
    End Sub
End Class
