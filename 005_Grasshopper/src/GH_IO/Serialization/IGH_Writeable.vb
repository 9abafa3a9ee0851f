Namespace GH_IO.Serialization

  ''' <summary>An object that can store itself in an archive chunk.</summary>
  Public Interface IGH_Writeable
    Function Write(writer As GH_IWriter) As Boolean
  End Interface

End Namespace
