Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Communication
    ''' <summary>
    ''' Turns objects into byte arrays with BinaryFormatter, optionally GZip-wrapped, and back
    ''' again. It has only shared members, and the private constructor prevents instances.
    ''' </summary>
    Public NotInheritable Class CompressedSerialiser

        Private Sub New()
        End Sub

        Public Shared Function Serialise(Of T As Class)(theObject As Object) As Byte()
            Dim binFmt As New BinaryFormatter
            Using ms As New MemoryStream()
                binFmt.Serialize(ms, theObject)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' CType throws InvalidCastException when the payload is another type, whereas Decompress
        ''' returns Nothing.
        ''' </summary>
        Public Shared Function Deserialise(Of T As Class)(theData As Byte()) As T
            Dim binFmt As New BinaryFormatter
            Using ms As MemoryStream = New MemoryStream(theData)
                Return CType(binFmt.Deserialize(ms), T)
            End Using
        End Function

        Public Shared Function Decompress(Of T As Class)(compressedData As Byte()) As T
            Dim result As T = Nothing
            Using ms = New MemoryStream()
                ms.Write(compressedData, 0, compressedData.Length)
                ' After Write the position is at the end, so without rewinding the decompressor
                ' would read nothing.
                ms.Position = 0
                Using ds As New GZipStream(ms, CompressionMode.Decompress, True)
                    ds.Flush()
                    Dim bf As New BinaryFormatter()
                    result = TryCast(bf.Deserialize(ds), T)
                End Using
            End Using
            Return result
        End Function

        Public Shared Function Compress(Of T)(data As T) As Byte()
            Dim compressedData As Byte() = Nothing
            ' Create the compressed stream.
            Using outFile As New MemoryStream()
                ' leaveOpen keeps outFile usable after gz is disposed. Disposal writes the final
                ' GZip block, so ToArray must come after the inner Using.
                Using gz As New GZipStream(outFile, CompressionMode.Compress, True)
                    Dim bf As New BinaryFormatter()
                    bf.Serialize(gz, data)
                End Using

                compressedData = outFile.ToArray()
            End Using
            Return compressedData
        End Function

        Public Shared Function Compress(data As Byte()) As Byte()
            Dim compressedData As Byte() = Nothing
            ' Create the compressed stream.
            Using outFile As New MemoryStream()
                Using gz As New GZipStream(outFile, CompressionMode.Compress, True)
                    Using b = New BinaryWriter(gz, System.Text.Encoding.UTF8, True)
                        ' Writes the raw bytes with no length prefix and no formatter header. The
                        ' output therefore decompresses to the bytes themselves and cannot be read
                        ' by Decompress.
                        b.Write(data)
                    End Using
                    gz.Flush()
                End Using
                outFile.Flush()
                compressedData = outFile.ToArray()
            End Using
            Return compressedData
        End Function
    End Class
End Namespace
