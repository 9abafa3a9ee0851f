' Callback that returns an element's x, y and z through ByRef arguments.
Namespace Grasshopper.Kernel.Geometry.SpatialTrees

  Public Delegate Sub Coordinates3d(Of T)(element As T, ByRef x As Double, ByRef y As Double, ByRef z As Double)

End Namespace
