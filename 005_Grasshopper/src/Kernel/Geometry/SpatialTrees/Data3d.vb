' Stores an item list, a coordinate converter for those items and a limit of at least one, plus
' three flags the constructor sets.
Namespace Grasshopper.Kernel.Geometry.SpatialTrees

  Friend Class Data3d(Of T)

    Friend m_items As List(Of T)
    Friend m_converter As Coordinates3d(Of T)
    Friend m_limit As Integer

    Friend Property WeightedSubdivision As Boolean
    Friend Property Shrunk As Boolean
    Friend Property Collapsed As Boolean

    Friend Sub New(ByVal converter As Coordinates3d(Of T), ByVal items As List(Of T), ByVal limit As Integer)
      If converter Is Nothing Then Throw New ArgumentNullException("converter")
      If limit < 1 Then Throw New InvalidOperationException("limit must be higher than zero")

      ' A null list becomes an empty one, so m_items is never Nothing; a passed list is stored as
      ' given.
      If items Is Nothing Then items = New List(Of T)()

      m_items = items
      m_converter = converter
      m_limit = limit
      Shrunk = False
      Collapsed = False
      WeightedSubdivision = True
    End Sub

  End Class

End Namespace
