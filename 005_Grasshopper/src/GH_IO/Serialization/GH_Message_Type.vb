Namespace GH_IO.Serialization

  ''' <summary>The severity of a message collected by an archive while writing or reading.</summary>
  Public Enum GH_Message_Type As Integer
    info = 0
    warning = 1
    [error] = 2
  End Enum

End Namespace
