' Holds the options for one permissions report run: which kinds of membership and ownership to
' gather, the filter, the root and its child-depth limits, and the connection details. These
' settings are persisted as XML. Copy gives a copy with its own filter. SaveToFile and
' LoadFromFile round-trip the settings through XmlSerializer, except the password.
Imports System.Xml.Serialization
Imports System.IO

Public Class ReportSettings
    Public Property GetDirectMembers As Boolean
    Public Property GetNestedMembers As Boolean
    Public Property GetPrimaryMembers As Boolean
    Public Property GetOwners As Boolean

    Public Property Filter As FilterDefinition
    Public Property RootDn As String = String.Empty
    Public Property DoNotIncludeChildObjects As Boolean
    Public Property ChildLevelLimit As Integer
    Public Property ExcludeChildrenAfterLevel As Boolean
    Public Property RootType As ReportRootType

    Public Property Domain As String = String.Empty
    Public Property Username As String = String.Empty
    ''' <summary>
    ''' With XmlIgnore the password is never written to the file, so after LoadFromFile it holds its
    ''' initial empty value and must be set again before connecting.
    ''' </summary>
    <XmlIgnore()> _
    Public Property Password As String = String.Empty
    Public Property LdapServer As String = String.Empty

    Public Enum ReportRootType
        Domain
        GPO
        Custom
    End Enum

    Public Function Copy() As ReportSettings
        ' The shallow clone is enough for the strings, booleans and enum. Filter is copied
        ' separately so that editing the copy's filter leaves this one untouched, and a Nothing
        ' filter stays Nothing.
        Dim t As ReportSettings = DirectCast(MemberwiseClone(), ReportSettings)

        If Me.Filter IsNot Nothing Then
            t.Filter = Me.Filter.Copy
        End If

        Return t
    End Function

    Public Sub SaveToFile(ByVal FilePath As String)
        ' FileMode.Create overwrites any existing file at the path.
        Using fs As New FileStream(FilePath, FileMode.Create)
            Dim sr As New XmlSerializer(GetType(ReportSettings))
            sr.Serialize(fs, Me)
        End Using
    End Sub

    Public Shared Function LoadFromFile(ByVal FilePath As String) As ReportSettings
        ' FileMode.Open throws if the file is missing, and Deserialize throws
        ' InvalidOperationException when the XML does not match ReportSettings.
        Using fs As New FileStream(FilePath, FileMode.Open)
            Dim sr As New XmlSerializer(GetType(ReportSettings))
            Return DirectCast(sr.Deserialize(fs), ReportSettings)
        End Using
    End Function


    Public Property GetDisplayNames As Boolean
End Class
