Imports System.Xml.Serialization

Public Class SmtpSettings
    Property Server As String
    Property Port As Integer
    Property UseSsl As Boolean
    Property Username As String
    ''' <summary>
    ''' Excluded from XML and recomputed on every read by decrypting EncryptedPassword, so only the
    ''' encrypted form is serialized.
    ''' </summary>
    <XmlIgnore> _
    ReadOnly Property Password As String
        Get
            Return Keys.DecryptString(EncryptedPassword)
        End Get
    End Property
    Property EncryptedPassword As String
    Property Recipient As String
    Property Sender As String
    Property Subject As String

End Class
