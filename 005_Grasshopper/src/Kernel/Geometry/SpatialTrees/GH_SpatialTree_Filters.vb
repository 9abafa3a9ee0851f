Imports System
Imports Grasshopper.Kernel.Data
Namespace Grasshopper.Kernel.Geometry.SpatialTrees

  ''' <summary>
  ''' Validation method for Node3d objects.
  ''' </summary>
  ''' <typeparam name="T">Base data type</typeparam>
  ''' <param name="element">Data element</param>
  ''' <param name="globalIndex">Global index in spatial data tree</param>
  ''' <param name="node">Parent node</param>
  ''' <returns>True if the data element is valid, False if it is not.</returns>
  Public Delegate Function Validation3d(Of T)(element As T, globalIndex As Integer, node As Node3d(Of T)) As Boolean

End Namespace
