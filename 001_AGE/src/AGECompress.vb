Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace AGECompress
    ''' <summary>
    ''' XML kept in the database as GZip of its UTF-8 bytes, in Base64 text.
    ''' </summary>
    Public Class StringCompressor
        Public Shared Function CompressString(Texto As String) As String
            Using ms As New MemoryStream
                ' The GZipStream is disposed before ms.ToArray runs, because disposing it writes
                ' the last compressed block and the GZip footer; ToArray still works on the closed
                ' MemoryStream.
                Using gz As New GZipStream(ms, CompressionMode.Compress)
                    Dim b = Encoding.UTF8.GetBytes(Texto)
                    gz.Write(b, 0, b.Length)
                End Using
                Return Convert.ToBase64String(ms.ToArray)
            End Using
        End Function
        Public Shared Function DecompressString(Comprimido As String) As String
            ' Reverses CompressString step by step: Base64 to bytes, GZip decompression, then
            ' UTF-8 text. Input that is not valid Base64 or GZip throws instead of returning a
            ' value.
            Using gz As New GZipStream(New MemoryStream(Convert.FromBase64String(Comprimido)), CompressionMode.Decompress)
                Using sr As New StreamReader(gz, Encoding.UTF8)
                    Return sr.ReadToEnd
                End Using
            End Using
        End Function
    End Class
End Namespace
