' A hint with a name and an id that casts data into a ByRef target and returns a success flag.
Namespace Grasshopper.Kernel.Parameters
  Public Interface IGH_TypeHint
    ReadOnly Property TypeName As String
    ReadOnly Property HintID As Guid

    Function Cast(data As Object, ByRef target As Object) As Boolean
  End Interface
End Namespace
