' Stand-in for the System.Windows.Media colour types of WPF's PresentationCore (Color, Colors,
' ColorConverter), which Mono lacks. Only the members ResultsExporter calls.
Namespace System.Windows.Media

    Public Structure Color
        Public Property A As Byte
        Public Property R As Byte
        Public Property G As Byte
        Public Property B As Byte
    End Structure

    Public NotInheritable Class Colors
        Public Shared ReadOnly Property Black As Color
            Get
                Return New Color With {.A = 255}
            End Get
        End Property

        Public Shared ReadOnly Property Blue As Color
            Get
                Return New Color With {.A = 255, .B = 255}
            End Get
        End Property
    End Class

    Public Class ColorConverter
        ''' <summary>
        ''' Reads "#AARRGGBB" into a Color.
        ''' </summary>
        Public Shared Function ConvertFromString(ByVal value As String) As Object
            Dim Argb As UInteger = Convert.ToUInt32(value.TrimStart("#"c), 16)
            Return New Color With {.A = CByte(Argb >> 24), .R = CByte((Argb >> 16) And 255), .G = CByte((Argb >> 8) And 255), .B = CByte(Argb And 255)}
        End Function
    End Class

End Namespace
