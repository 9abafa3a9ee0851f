Namespace GH_IO.Serialization

  ''' <summary>
  ''' A chunk that belongs to no archive: a stand-alone tree of items and chunks that stores itself
  ''' as XML text or as bytes (undo records, clipboard and drag data, settings, user objects).
  ''' </summary>
  Public Class GH_LooseChunk
    Inherits GH_Chunk

    Public Sub New(name As String)
      MyBase.New(name, -1, Nothing)
    End Sub

    Public Sub New(name As String, index As Integer)
      MyBase.New(name, index, Nothing)
    End Sub

    ''' <summary>The chunk as an XML document.</summary>
    Public Function Serialize_Xml() As String
      Return GH_ArchiveFormat.ToXml(Me)
    End Function

    ''' <summary>Replaces the content with that of an XML document. False when the text cannot be read.</summary>
    Public Function Deserialize_Xml(xml As String) As Boolean
      Try
        GH_ArchiveFormat.FromXml(Me, xml)
        Return True
      Catch ex As Exception
        Clear()
        AddMessage(String.Format("The XML text could not be read: {0}", ex.Message), GH_Message_Type.error)
        Return False
      End Try
    End Function

    ''' <summary>The chunk as compressed bytes.</summary>
    Public Function Serialize_Binary() As Byte()
      Return GH_ArchiveFormat.ToBytes(Me)
    End Function

    ''' <summary>Replaces the content with that of serialized bytes. False when they cannot be read.</summary>
    Public Function Deserialize_Binary(data As Byte()) As Boolean
      Try
        GH_ArchiveFormat.FromBytes(Me, data)
        Return True
      Catch ex As Exception
        Clear()
        AddMessage(String.Format("The data could not be read: {0}", ex.Message), GH_Message_Type.error)
        Return False
      End Try
    End Function
  End Class

End Namespace
