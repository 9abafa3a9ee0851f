' Common interface of the model data goo (values and content read from or written to the host model).
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Goo that holds host model data; comparable and equatable among model data, with a display name.
  ''' </summary>
  Public Interface IGH_ModelData
    Inherits IGH_Goo, IEquatable(Of IGH_ModelData), IComparable(Of IGH_ModelData)

    ReadOnly Property DisplayName As String
  End Interface
End Namespace
