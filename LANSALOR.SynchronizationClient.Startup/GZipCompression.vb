Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Global.Microsoft.ServiceModel.Samples

    ''' <summary>
    ''' Payloads of the central services and the LaptopDiffgram rows: a T written with the
    ''' BinaryFormatter and compressed with gzip.
    ''' </summary>
    Public Class GZipCompression(Of T)
        Implements IDisposable

        Public Function Decompress(ByVal data As Byte()) As T
            If data Is Nothing Then Return Nothing
            Using input As New GZipStream(New MemoryStream(data), CompressionMode.Decompress)
                Return CType(New BinaryFormatter().Deserialize(input), T)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
