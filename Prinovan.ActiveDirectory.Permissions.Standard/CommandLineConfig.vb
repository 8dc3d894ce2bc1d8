Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Public Class CommandLineConfig

    Property ReportSettings As ReportSettings = New ReportSettings

    Property EncryptedPassword As String

    Property SmtpSettings As SmtpSettings

    Property ExportSettings As ExportSettings = New ExportSettings

    ''' <summary>
    ''' Marked XmlIgnore, so SaveToFile never writes this path; LoadFromFile fills it with the path
    ''' the config was read from.
    ''' </summary>
    <XmlIgnore> _
    Property FilePath As String

    Property ExportToFile As Boolean

    Property SendEmail As Boolean

    Property ExportFilePath As String

    Property ExportFormat As ResultsExporter.ExportFileFormat

    Sub SaveToFile(Path As String)
        ' FileMode.Create replaces any existing file at Path, so a save overwrites the previous
        ' config entirely.
        Using Stream As New FileStream(Path, FileMode.Create)
            Dim Serializer As New XmlSerializer(GetType(CommandLineConfig))
            Serializer.Serialize(Stream, Me)
        End Using
    End Sub

    Shared Function LoadFromFile(FilePath As String) As CommandLineConfig
        ' FileMode.Open throws if the file does not exist.
        Using Stream As New FileStream(FilePath, FileMode.Open)
            Dim Serializer As New XmlSerializer(GetType(CommandLineConfig))
            Dim ReaderSettings As New XmlReaderSettings
            ' With DTDs prohibited, a document containing a DOCTYPE makes reading throw an
            ' XmlException, and the null resolver stops any external resources being fetched.
            ReaderSettings.DtdProcessing = DtdProcessing.Prohibit
            ReaderSettings.XmlResolver = Nothing
            Using Reader As XmlReader = XmlReader.Create(Stream, ReaderSettings)
                Dim Result As CommandLineConfig = DirectCast(Serializer.Deserialize(Reader), CommandLineConfig)
                ' The guard skips setting FilePath if deserialization yields Nothing.
                If Result IsNot Nothing Then
                    Result.FilePath = FilePath
                End If
                Return Result
            End Using
        End Using
    End Function
End Class
