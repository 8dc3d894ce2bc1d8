Imports System.Text.RegularExpressions

Namespace Global.Prinovan.WindowsApi.DirectoryServices
    ''' <summary>
    ''' Text helpers for distinguished names.
    ''' </summary>
    Public Class Paths
        ''' <summary>
        ''' The unescaped value of the first part of a DN: "CN=Smith\, Alice,OU=Sales,DC=corp"
        ''' gives "Smith, Alice".
        ''' </summary>
        Public Shared Function GetCnFromDistinguishedName(ByVal DistinguishedName As String) As String
            Return GetValue(SplitDn(DistinguishedName)(0))
        End Function

        ''' <summary>
        ''' The containers above the object, nearest first, joined by "/", with the domain in
        ''' dotted form last: "CN=Alice,CN=Users,DC=corp,DC=example" gives "Users/corp.example".
        ''' </summary>
        Public Shared Function GetParentContainerFromPath(ByVal Path As String) As String
            Dim Containers As New List(Of String)
            Dim DomainParts As New List(Of String)
            For Each Rdn As String In SplitDn(Path).Skip(1)
                If Rdn.StartsWith("DC=", StringComparison.OrdinalIgnoreCase) Then
                    DomainParts.Add(GetValue(Rdn))
                Else
                    Containers.Add(GetValue(Rdn))
                End If
            Next
            If DomainParts.Count > 0 Then Containers.Add(String.Join(".", DomainParts))
            Return String.Join("/", Containers)
        End Function

        ''' <summary>
        ''' Splits a DN at the commas that are not escaped; the parts stay escaped.
        ''' </summary>
        Private Shared Function SplitDn(ByVal Dn As String) As List(Of String)
            Dim Parts As New List(Of String)
            Dim Start As Integer = 0
            Dim i As Integer = 0
            Do While i < Dn.Length
                If Dn(i) = "\"c Then
                    i += 1
                ElseIf Dn(i) = ","c Then
                    Parts.Add(Dn.Substring(Start, i - Start).Trim())
                    Start = i + 1
                End If
                i += 1
            Loop
            Parts.Add(Dn.Substring(Start).Trim())
            Return Parts
        End Function

        ''' <summary>
        ''' The value of one part, with "\," and "\2C" style escapes undone.
        ''' </summary>
        Private Shared Function GetValue(ByVal Rdn As String) As String
            Return Regex.Replace(Rdn.Substring(Rdn.IndexOf("="c) + 1), "\\([0-9A-Fa-f]{2}|.)",
                Function(m) If(m.Groups(1).Value.Length = 2, ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString(), m.Groups(1).Value))
        End Function
    End Class
End Namespace
