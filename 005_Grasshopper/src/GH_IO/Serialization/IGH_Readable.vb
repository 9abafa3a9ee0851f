Namespace GH_IO.Serialization

  ''' <summary>An object that can restore itself from an archive chunk.</summary>
  Public Interface IGH_Readable
    Function Read(reader As GH_IReader) As Boolean
  End Interface

End Namespace
