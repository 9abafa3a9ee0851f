Imports System.IO
Imports System.IO.Compression

Namespace GH_IO.Serialization

  ''' <summary>Deflate compression of byte blocks.</summary>
  Public NotInheritable Class GH_Compression
    Private Sub New()
    End Sub

    ''' <summary>The deflated bytes, or Nothing for Nothing.</summary>
    Public Shared Function Compress(data As Byte()) As Byte()
      If data Is Nothing Then Return Nothing
      Using output As New MemoryStream()
        Using deflate As New DeflateStream(output, CompressionMode.Compress, True)
          deflate.Write(data, 0, data.Length)
        End Using
        Return output.ToArray()
      End Using
    End Function

    ''' <summary>The inflated bytes, or Nothing when the data is Nothing or not deflated data.</summary>
    Public Shared Function Decompress(data As Byte()) As Byte()
      If data Is Nothing Then Return Nothing
      Try
        Using input As New MemoryStream(data)
          Using deflate As New DeflateStream(input, CompressionMode.Decompress)
            Using output As New MemoryStream()
              deflate.CopyTo(output)
              Return output.ToArray()
            End Using
          End Using
        End Using
      Catch ex As InvalidDataException
        Return Nothing
      Catch ex As IOException
        ' Some runtimes report damaged deflate data as a plain IOException.
        Return Nothing
      End Try
    End Function
  End Class

End Namespace
