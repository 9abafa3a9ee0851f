Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Geometry
  ''' <summary>
  ''' Represents a collection of points which can be quickly searched.
  ''' </summary>
  Public Class PointCloud
#Region "members"
    Private m_tree As RTree 'Rtree which is used for spatial searches
    Private m_points As Collections.Point3dList
#End Region

#Region "constructors"
    Public Sub New()
      m_tree = New RTree()
      m_points = New Collections.Point3dList()
    End Sub
#End Region

#Region "methods"
    ''' <summary>
    ''' Inserts a point into the search tree.
    ''' </summary>
    ''' <param name="pt">The Point3d to insert.</param>
    ''' <returns>Index of the point.</returns>
    Public Function InsertPoint(pt As Point3d) As Integer
      ' The index is read before the add, so it equals the point's position in m_points.
      Dim index As Int32 = m_points.Count
      m_points.Add(pt)
      ' The tree stores that position as its id, so any tree search hit maps straight back into
      ' m_points.
      m_tree.Insert(pt, index)

      Return index
    End Function

#End Region

  End Class 'PointCloud
End Namespace
