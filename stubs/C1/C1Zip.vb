' Stand-in for ComponentOne's C1.C1Zip stream classes (C1ZStreamWriter, C1ZStreamReader): raw deflate
' through System.IO.Compression.DeflateStream. The base stream is left open for its owner to close.
Imports System.IO
Imports System.IO.Compression

Namespace C1.C1Zip

    Public Class C1ZStreamWriter
        Inherits DeflateStream

        ''' <summary>
        ''' Zip True asks for the zip-compatible (raw deflate) format, the only one written here.
        ''' Disposing finishes the compressed data.
        ''' </summary>
        Public Sub New(ByVal baseStream As Stream, ByVal zip As Boolean)
            MyBase.New(baseStream, CompressionMode.Compress, True)
        End Sub
    End Class

    Public Class C1ZStreamReader
        Inherits DeflateStream

        Public Sub New(ByVal baseStream As Stream, ByVal zip As Boolean)
            MyBase.New(baseStream, CompressionMode.Decompress, True)
        End Sub
    End Class

End Namespace
