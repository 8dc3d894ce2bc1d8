''' <summary>
''' Application class of the program; it adds no members of its own.
''' </summary>
Class Application

End Class
