Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' Goes over all the items of a data structure, branch after branch.
  ''' </summary>
  Public Interface IGH_StructureEnumerator
    Inherits IEnumerable(Of IGH_Goo)
  End Interface
End Namespace
