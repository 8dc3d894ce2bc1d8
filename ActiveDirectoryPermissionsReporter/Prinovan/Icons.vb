Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace Global.Prinovan.ActiveDirectory

    ''' <summary>
    ''' Images for the kinds of AD object. The artwork is not part of the project, so each is a
    ''' blank 16x16 image.
    ''' </summary>
    Public NotInheritable Class Icons
        Public Shared ReadOnly Property OrgImage As ImageSource = CreateBlankImage()
        Public Shared ReadOnly Property ContainerImage As ImageSource = CreateBlankImage()
        Public Shared ReadOnly Property UserImage As ImageSource = CreateBlankImage()
        Public Shared ReadOnly Property ComputerImage As ImageSource = CreateBlankImage()
        Public Shared ReadOnly Property ContactImage As ImageSource = CreateBlankImage()
        Public Shared ReadOnly Property GroupImage As ImageSource = CreateBlankImage()

        Private Shared Function CreateBlankImage() As ImageSource
            Dim image = BitmapSource.Create(16, 16, 96, 96, PixelFormats.Bgra32, Nothing, New Byte(16 * 16 * 4 - 1) {}, 16 * 4)
            image.Freeze()
            Return image
        End Function
    End Class

End Namespace
