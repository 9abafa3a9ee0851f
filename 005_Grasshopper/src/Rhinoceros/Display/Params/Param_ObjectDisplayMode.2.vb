Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>Object display mode parameter</summary>
  Public NotInheritable Class Param_ObjectDisplayMode
    Inherits ModelContentParam(Of ModelDisplayMode)

  End Class

End Namespace
