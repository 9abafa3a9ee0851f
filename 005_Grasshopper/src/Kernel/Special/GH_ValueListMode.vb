' Display modes for a value list; CheckList is 0, so a zero-initialised mode reads as CheckList,
' not DropDown.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base
Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special
  Public Enum GH_ValueListMode
    DropDown = 1
    Sequence = 2
    Cycle = 3
    CheckList = 0
  End Enum
End Namespace
