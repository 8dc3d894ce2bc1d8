' Appends timestamped debug lines to one shared log file, but only when DebugEnabled is True and
' LogPath is set. Otherwise each call returns without doing anything. Writes from every thread go
' through one shared lock, and failures to create the directory or to write are rethrown as
' ApplicationException naming the path.
Imports System.IO
Imports System.Threading
Imports Prinovan.WindowsApi

Public Class Log
    ''' <summary>
    ''' One lock object serves all callers, so entries written at the same moment within this
    ''' process don't interleave.
    ''' </summary>
    Private Shared _Lock As New Object
    Public Shared Property LogPath As String = String.Empty
    Public Shared Property DebugEnabled As Boolean

    <DebuggerStepThrough()>
    Public Shared Sub WriteDebugEntry(ByVal Message As String)
        If _DebugEnabled = True Then
            'Do we have a log path set
            If String.IsNullOrEmpty(_LogPath) Then Return


            'Lock so we're thread-safe
            SyncLock _Lock

                'Does our directory exist?
                Dim Directory As String = IO.Path.GetDirectoryName(_LogPath)
                If Not IO.Directory.Exists(Directory) Then
                    Try
                        IO.Directory.CreateDirectory(Directory)
                    Catch ex As Exception
                        Throw New ApplicationException("Error writing to debug log file, target directory (" & Directory & ") could not be created due to the following error: " & ex.Message)
                    End Try
                End If

                'Write the message
                Try
                    ' Each line is the timestamp, a tab, the thread name (blank if the thread is
                    ' unnamed), a tab, and the trimmed message, appended to the end of the file.
                    My.Computer.FileSystem.WriteAllText(_LogPath, Now.ToString & " " & vbTab & Thread.CurrentThread.Name & " " & vbTab & Message.Trim & vbCrLf, True)
                Catch ex As Exception
                    Throw New ApplicationException("Error writing to debug log file (" & _LogPath & ") : " & ex.Message)
                End Try

            End SyncLock

        End If
    End Sub

End Class
