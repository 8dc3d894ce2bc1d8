' Stand-in for ADPermissionsReporterActivation.exe, the maker's activation program. Activation is
' not available here: it neither checks nor stores the key it is given, and always refuses.
Friend Module Program

    Function Main() As Integer
        Console.Error.WriteLine("Product activation is not available in this build. No key was checked or stored.")
        Return 1
    End Function

End Module
