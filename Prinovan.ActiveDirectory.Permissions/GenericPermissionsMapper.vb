Imports System.DirectoryServices

Public Class GenericPermissionsMapper

    ''' <summary>
    ''' Permissions for generic rights
    ''' </summary>
    <Flags()>
    Public Enum GenericRights
        ''' <summary>
        ''' These four flags are the top four bits of the 32-bit access mask.
        ''' </summary>
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GENERIC_EXECUTE = &H20000000
        GENERIC_ALL = &H10000000
    End Enum

    ''' <summary>
    ''' Each legacy GENERIC_ bit that is set adds the matching composite ActiveDirectoryRights
    ''' value.
    ''' </summary>
    Public Shared Function MapGenericRights(ByVal OriginalRights As ActiveDirectoryRights) As ActiveDirectoryRights
        Dim Result As ActiveDirectoryRights = Nothing
        If (OriginalRights And GenericRights.GENERIC_ALL) = GenericRights.GENERIC_ALL Then
            Result = Result Or ActiveDirectoryRights.GenericAll
        End If
        If (OriginalRights And GenericRights.GENERIC_EXECUTE) = GenericRights.GENERIC_EXECUTE Then
            Result = Result Or ActiveDirectoryRights.GenericExecute
        End If
        If (OriginalRights And GenericRights.GENERIC_READ) = GenericRights.GENERIC_READ Then
            Result = Result Or ActiveDirectoryRights.GenericRead
        End If
        If (OriginalRights And GenericRights.GENERIC_WRITE) = GenericRights.GENERIC_WRITE Then
            Result = Result Or ActiveDirectoryRights.GenericWrite
        End If

        ' Clear the four generic flags, keeping every other bit such as AccessSystemSecurity
        ' Example: &H80000080 has GENERIC_READ; clearing leaves &H80, and ORing GenericRead
        ' (&H20094) returns &H20094.
        OriginalRights = OriginalRights And &HFFFFFFF

        Return OriginalRights Or Result
    End Function

End Class
