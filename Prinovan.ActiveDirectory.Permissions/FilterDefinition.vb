' Holds a named filter made of two lists of FilterCondition, one for objects and one for
' permissions, and saves or loads it as XML with XmlSerializer. FilePath is left out of the XML,
' so LoadFromFile sets it from the path it read, and SaveToFile writes back to that same path.
' GetFullFilterDescription turns a condition list, including nested groups, into one readable
' line.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text

Public Class FilterDefinition

    ''' <summary>
    ''' Parameterless constructor that XmlSerializer needs in order to create instances when
    ''' loading.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Enum FilterStatus
        Unknown
        MatchesFilter           'Used for ACEs with no children or group members - the object does itself match the filter
        ChildMatchesFilter      'Used for ACEs with children - the object does not match the filter, but children do
        GroupMemberMatchesFilter    'Used for ACEs that are inherited from a group - the ACE matches, but it's from a group that matches
        DoesNotMatchFilter      'Nothing matches
    End Enum

    Public Property Name As String = String.Empty
    ''' <summary>
    ''' Each new instance gets a fresh Guid, and when loading, XmlSerializer sets this from the XML
    ''' after construction, so a saved ID survives a save and load.
    ''' </summary>
    Public Property UniqueID As Guid = Guid.NewGuid

    Public Property ObjectConditions As New List(Of FilterCondition)
    Public Property PermissionConditions As New List(Of FilterCondition)

    ''' <summary>
    ''' The copy keeps the same UniqueID and FilePath, and its new lists are filled with each
    ''' condition's Copy result, so adding or removing conditions on the copy leaves the original
    ''' lists unchanged.
    ''' </summary>
    Public Function Copy() As FilterDefinition
        Dim Result As New FilterDefinition
        Result.Name = Name
        Result.UniqueID = UniqueID
        Result.FilePath = FilePath

        For Each f As FilterCondition In ObjectConditions
            Result.ObjectConditions.Add(f.Copy)
        Next

        For Each f As FilterCondition In PermissionConditions
            Result.PermissionConditions.Add(f.Copy)
        Next

        Return Result
    End Function

    <XmlIgnore()>
    Public Property FilePath As String = String.Empty

    Public Sub SaveToFile()
        ' FileMode.Create replaces any existing file, and FilePath must already be set.
        Using Filestream As New FileStream(FilePath, FileMode.Create)
            Dim Serializer As New XmlSerializer(GetType(FilterDefinition))
            Serializer.Serialize(Filestream, Me)
        End Using
    End Sub

    Public Shared Function LoadFromFile(ByVal FilePath As String) As FilterDefinition
        ' FileMode.Open throws if the file does not exist.
        Using Filestream As New FileStream(FilePath, FileMode.Open)
            Dim Serializer As New XmlSerializer(GetType(FilterDefinition))
            Dim Result As FilterDefinition = Serializer.Deserialize(Filestream)
            If Result IsNot Nothing Then
                Result.FilePath = FilePath
            End If
            Return Result
        End Using
    End Function

    Public Shared Function GetFullFilterDescription(ByVal FilterList As List(Of FilterCondition)) As String
        If FilterList Is Nothing Then
            Return String.Empty
        End If

        Dim SB As New System.Text.StringBuilder
        For i As Integer = 0 To FilterList.Count - 1
            ' The first item gets no operator unless it is a group, so A followed by B with
            ' OperatorToPreviousIsOr reads "A … OR B … ". A group is always prefixed with AND or
            ' OR, even in first place.
            If i <> 0 OrElse FilterList(i).IsGroup Then
                If FilterList(i).OperatorToPreviousIsOr Then
                    SB.Append("OR ")
                Else
                    SB.Append("AND ")
                End If
            End If

            If FilterList(i).IsGroup Then
                SB.Append("(")
                ' Recurses into the group's children and trims the trailing space the last child
                ' condition adds before the closing bracket.
                SB.Append(GetFullFilterDescription(FilterList(i).Children).TrimEnd)
                SB.Append(")")
            Else
                SB.Append(FilterCondition.GetDisplayTextForFilterType(FilterList(i).Type) & " " & FilterCondition.GetDisplayTextForOperator(FilterList(i).Operator) & " " & FilterList(i).ValueDisplayTextWithOptions & " ")
            End If
        Next
        Return SB.ToString
    End Function

End Class
