' Stands in for Windows' System.DirectoryServices.ActiveDirectory: DirectoryContext and
' Domain.GetDomain, which the projects use only to test that a domain can be reached by its
' DNS name. Works over LDAP through the DirectoryEntry stand-in.
Namespace ActiveDirectory

    Public Enum DirectoryContextType
        Domain = 0
    End Enum

    Public Class DirectoryContext
        Friend ReadOnly ContextType As DirectoryContextType
        Friend ReadOnly Name As String
        Friend ReadOnly UserName As String
        Friend ReadOnly Password As String

        Public Sub New(ByVal contextType As DirectoryContextType, ByVal name As String)
            Me.New(contextType, name, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal contextType As DirectoryContextType, ByVal name As String, ByVal username As String, ByVal password As String)
            Me.ContextType = contextType
            Me.Name = name
            Me.UserName = username
            Me.Password = password
        End Sub
    End Class

    Public MustInherit Class ActiveDirectoryPartition
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Domain
        Inherits ActiveDirectoryPartition

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Binds to the domain by its DNS name: the server answering for that name must hold the
        ''' domain's naming context. Throws ActiveDirectoryObjectNotFoundException otherwise.
        ''' </summary>
        Public Shared Function GetDomain(ByVal context As DirectoryContext) As Domain
            Dim Expected As String = "DC=" & context.Name.TrimEnd("."c).Replace(".", ",DC=")
            Try
                Using RootDse As New DirectoryEntry("LDAP://" & context.Name & "/rootDSE")
                    If Not String.IsNullOrEmpty(context.UserName) Then
                        RootDse.Username = context.UserName
                        RootDse.Password = context.Password
                    End If
                    If String.Equals(CStr(RootDse.Properties("defaultNamingContext").Value), Expected, StringComparison.OrdinalIgnoreCase) Then Return New Domain
                End Using
            Catch ex As Exception
                Throw New ActiveDirectoryObjectNotFoundException("The specified domain does not exist or cannot be contacted: " & ex.Message, ex)
            End Try
            Throw New ActiveDirectoryObjectNotFoundException("The specified domain does not exist or cannot be contacted: " & context.Name)
        End Function
    End Class

    Public Class ActiveDirectoryObjectNotFoundException
        Inherits Exception

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

End Namespace
