' Data that may point at referenced content, with flags for whether it is referenced and whether
' it is loaded, a load call that reports success, and an unload call.
Imports GH_IO
Imports GH_Util.Prompt
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Types

#Region "Interfaces"

  Public Interface IGH_ReferencedData
    Inherits IGH_Goo

    ReadOnly Property IsReferencedData() As Boolean
    ReadOnly Property IsReferencedDataLoaded() As Boolean

    Function LoadReferencedData() As Boolean
    Sub UnloadReferencedData()

  End Interface

#End Region

End Namespace
