Imports System.IO
Imports System.Xml
Imports GH_IO.Types

Namespace GH_IO.Serialization

  ''' <summary>
  ''' What every chunk of an archive offers: its name and index, its items and child chunks, the
  ''' archive it belongs to, messages, and storing itself in the binary and the XML form.
  ''' </summary>
  Public Interface GH_IChunk
    ''' <summary>The archive this chunk belongs to, or Nothing for a loose chunk.</summary>
    ReadOnly Property Archive As GH_Archive
    ''' <summary>The file path of the archive, or Nothing when it has none.</summary>
    ReadOnly Property ArchiveLocation As String
    ReadOnly Property Name As String
    ''' <summary>The index of the chunk among chunks of the same name, or -1 when it has none.</summary>
    ReadOnly Property Index As Integer
    ReadOnly Property ItemCount As Integer
    ReadOnly Property Items As List(Of GH_Item)
    ReadOnly Property ChunkCount As Integer
    ReadOnly Property Chunks As List(Of GH_IChunk)

    Sub AddMessage(m As String, t As GH_Message_Type)

    Sub Write(writer As BinaryWriter)
    Sub Write(writer As XmlWriter)
    Sub Read(reader As BinaryReader)
    Sub Read(node As XmlNode)
  End Interface

End Namespace
