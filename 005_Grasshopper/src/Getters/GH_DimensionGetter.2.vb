' Declares GH_DimensionGetter as a Friend class and gives it no members.
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Getters
  Friend Class GH_DimensionGetter
  End Class
End Namespace
