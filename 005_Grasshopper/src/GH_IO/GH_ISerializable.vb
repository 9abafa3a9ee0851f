Imports GH_IO.Serialization

Namespace GH_IO

  ''' <summary>
  ''' An object that stores itself in an archive chunk and restores itself from one. Both return
  ''' True on success.
  ''' </summary>
  Public Interface GH_ISerializable
    Function Write(writer As GH_IWriter) As Boolean
    Function Read(reader As GH_IReader) As Boolean
  End Interface

End Namespace
