' Packages one finished report run (time, user, the settings used, any errors and the per-object
' results) and stores it as XML compressed through C1Zip streams. LoadReportFromFile reverses
' SaveToFile. Because ReportSettings ignores Password, saved reports never hold it.
Imports System.Xml.Serialization
Imports System.IO
Imports C1.C1Zip

Public Class ResultSet
    Public Property RunAt As DateTime
    Public Property RunBy As String = String.Empty
    Public Property Settings As ReportSettings
    Public Property ErrorsEncounterd As New List(Of ErrorDetails)
    Public Property Results As New List(Of ADObjectResult)

    Public Sub SaveToFile(ByVal FilePath As String)
        Using fs As New FileStream(FilePath, FileMode.Create)
            ' The nested Using disposes the compression writer before the file stream beneath it.
            Using zfs As New C1ZStreamWriter(fs, True)
                Dim sr As New XmlSerializer(GetType(ResultSet))
                sr.Serialize(zfs, Me)
            End Using
        End Using

    End Sub

    Public Shared Function LoadReportFromFile(ByVal FilePath As String) As ResultSet
        Using fs As New FileStream(FilePath, FileMode.Open)
            ' Reading must go through the decompressing reader, because the file holds compressed
            ' data rather than plain XML.
            Using zfs As New C1ZStreamReader(fs, True)
                Dim sr As New XmlSerializer(GetType(ResultSet))
                Return DirectCast(sr.Deserialize(zfs), ResultSet)
            End Using
        End Using
    End Function
End Class
