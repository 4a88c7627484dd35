' Stand-in for Microsoft.ServiceModel.Samples.GZipCompression(Of T), outside code that no
' package registry serves: a small working replacement with the members this project calls.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization

Namespace Global.Microsoft.ServiceModel.Samples

    ''' <summary>
    ''' Serialises an object with the DataContractSerializer and GZips the bytes.
    ''' </summary>
    Public Class GZipCompression(Of T)
        Implements IDisposable

        Public Function Compress(ByVal value As T) As Byte()
            Using buffer As New MemoryStream()
                Using zip As New GZipStream(buffer, CompressionMode.Compress)
                    Dim serializer As New DataContractSerializer(GetType(T))
                    serializer.WriteObject(zip, value)
                End Using
                Return buffer.ToArray()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
