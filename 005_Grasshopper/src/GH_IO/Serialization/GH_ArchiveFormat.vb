Imports System.IO
Imports System.Text
Imports System.Xml

Namespace GH_IO.Serialization

  ''' <summary>
  ''' The two stored forms of a chunk tree. XML: an &lt;Archive&gt; element holding the chunk.
  ''' Binary: the 4 bytes "GHIO", a format number, then the chunk tree deflated.
  ''' </summary>
  Friend NotInheritable Class GH_ArchiveFormat
    ''' <summary>
    ''' Only the shared members are used; the class is never created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Four bytes that open every binary archive; the format number follows at index Magic.Length,
    ''' so the header is 5 bytes long.
    ''' </summary>
    Private Shared ReadOnly Magic As Byte() = Encoding.ASCII.GetBytes("GHIO")
    Private Const FormatNumber As Byte = 1

    ''' <summary>A StringWriter whose XML declaration says utf-8.</summary>
    Private NotInheritable Class Utf8StringWriter
      Inherits StringWriter
      Public Sub New()
        MyBase.New(Globalization.CultureInfo.InvariantCulture)
      End Sub
      ''' <summary>
      ''' XmlWriter copies this encoding's name into the XML declaration; a plain StringWriter
      ''' reports UTF-16, which would contradict the UTF-8 bytes that WriteToFile writes.
      ''' </summary>
      Public Overrides ReadOnly Property Encoding As Encoding
        Get
          Return New UTF8Encoding(False)
        End Get
      End Property
    End Class

    Public Shared Function ToXml(chunk As GH_Chunk) As String
      Dim settings As New XmlWriterSettings With {
        .Indent = True,
        .IndentChars = "  ",
        .NewLineHandling = NewLineHandling.Entitize
      }
      Using text As New Utf8StringWriter()
        Using writer As XmlWriter = XmlWriter.Create(text, settings)
          writer.WriteStartDocument(True)
          chunk.WriteElement(writer, "Archive")
          writer.WriteEndDocument()
        End Using
        ' Taken after the inner Using has disposed the XmlWriter, which flushes the closing tags
        ' into the text.
        Return text.ToString()
      End Using
    End Function

    Public Shared Sub FromXml(chunk As GH_Chunk, xml As String)
      If xml Is Nothing Then Throw New ArgumentNullException("xml")
      ' With no resolver, no external DTD or entity is fetched during loading; whitespace nodes
      ' are kept.
      Dim document As New XmlDocument With {.PreserveWhitespace = True, .XmlResolver = Nothing}
      document.LoadXml(xml)
      If document.DocumentElement Is Nothing Then Throw New InvalidDataException("The XML text holds no element.")
      chunk.Read(document.DocumentElement)
    End Sub

    Public Shared Function ToBytes(chunk As GH_Chunk) As Byte()
      Dim tree As Byte()
      Using stream As New MemoryStream()
        ' FromBytes reads with the same UTF-8 encoding, so strings written here read back
        ' unchanged.
        Using writer As New BinaryWriter(stream, Encoding.UTF8)
          chunk.Write(writer)
        End Using
        tree = stream.ToArray()
      End Using
      Dim packed As Byte() = GH_Compression.Compress(tree)
      ' The bound is the last index, so the array holds Magic.Length + packed.Length + 1 bytes: 4
      ' magic, 1 format, then the packed tree; 10 packed bytes give 15.
      Dim data(Magic.Length + packed.Length) As Byte
      Magic.CopyTo(data, 0)
      data(Magic.Length) = FormatNumber
      packed.CopyTo(data, Magic.Length + 1)
      Return data
    End Function

    ''' <summary>True when the bytes start like the binary form.</summary>
    Public Shared Function IsBinary(data As Byte()) As Boolean
      ' At least 5 bytes are required, so FromBytes can read the format byte at index 4; a 4-byte
      ' input fails here.
      If data Is Nothing OrElse data.Length <= Magic.Length Then Return False
      For i As Integer = 0 To Magic.Length - 1
        If data(i) <> Magic(i) Then Return False
      Next
      Return True
    End Function

    Public Shared Sub FromBytes(chunk As GH_Chunk, data As Byte())
      If data Is Nothing Then Throw New ArgumentNullException("data")
      If Not IsBinary(data) Then Throw New InvalidDataException("The data is not an archive.")
      If data(Magic.Length) <> FormatNumber Then Throw New InvalidDataException(String.Format("Unknown archive format {0}.", data(Magic.Length)))
      ' Bound data.Length - 6 gives data.Length - 5 bytes, everything after the header; a 15-byte
      ' archive yields 10 packed bytes.
      Dim packed(data.Length - Magic.Length - 2) As Byte
      Array.Copy(data, Magic.Length + 1, packed, 0, packed.Length)
      Dim tree As Byte() = GH_Compression.Decompress(packed)
      ' Deserialize_Binary catches this exception and records it as an error message.
      If tree Is Nothing Then Throw New InvalidDataException("The archive data is damaged.")
      Using reader As New BinaryReader(New MemoryStream(tree), Encoding.UTF8)
        chunk.Read(reader)
      End Using
    End Sub
  End Class

End Namespace
