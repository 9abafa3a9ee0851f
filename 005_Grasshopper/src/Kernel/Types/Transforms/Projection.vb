' Flattens geometry onto a single plane by passing the stored plane to Transform.PlanarProjection.
' Reverse returns another projection onto the same plane rather than an inverse, since a planar
' projection discards distance along the normal. ToString names the projection after the world
' plane it matches, and Write and Read store the plane as nine doubles under matching keys.
Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types.Transforms
  Public Class Projection
    Implements ITransform

#Region "Members"
    Private m_plane As Plane
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal plane As Plane)
      m_plane = plane
    End Sub
#End Region

#Region "Interface"
    Public Function Duplicate() As ITransform Implements ITransform.Duplicate
      Return New Projection(m_plane)
    End Function
    Public Function Reverse() As ITransform Implements ITransform.Reverse
      ' Returns a projection onto the same plane, read through the property rather than the field.
      Return New Projection(ProjectionPlane)
    End Function
#End Region

#Region "Properties"
    Property ProjectionPlane As Plane
      Get
        Return m_plane
      End Get
      Set(ByVal value As Plane)
        m_plane = value
      End Set
    End Property
    Public ReadOnly Property Name As String Implements ITransform.Name
      Get
        Return "Projection"
      End Get
    End Property
#End Region

#Region "Methods"
    Public Function ToMatrix() As Rhino.Geometry.Transform Implements ITransform.ToMatrix
      Return Rhino.Geometry.Transform.PlanarProjection(m_plane)
    End Function
    Public Overrides Function ToString() As String Implements ITransform.ToString
      ' The plane normal is tested against world Z, then Y, then X, within a tolerance of 0.0001.
      ' IsParallelTo returns a nonzero value for both parallel and opposite vectors, so a normal
      ' of (0,0,-1) still yields "Projection XY".
      If m_plane.ZAxis.IsParallelTo(Vector3d.ZAxis, 0.0001) <> 0 Then
        Return "Projection XY"
      ElseIf m_plane.ZAxis.IsParallelTo(Vector3d.YAxis, 0.0001) <> 0 Then
        Return "Projection XZ"
      ElseIf m_plane.ZAxis.IsParallelTo(Vector3d.XAxis, 0.0001) <> 0 Then
        Return "Projection YZ"
      End If
      ' Any tilted plane, for example one with normal (1,1,0), gets the generic name.
      Return "Projection"
    End Function
#End Region

#Region "IO"
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements ITransform.Write
      ' The z-axis is not written; it is rebuilt from the two saved axes on Read.
      writer.SetDouble("plane.origin.x", m_plane.OriginX)
      writer.SetDouble("plane.origin.y", m_plane.OriginY)
      writer.SetDouble("plane.origin.z", m_plane.OriginZ)
      writer.SetDouble("plane.xaxis.x", m_plane.XAxis.X)
      writer.SetDouble("plane.xaxis.y", m_plane.XAxis.Y)
      writer.SetDouble("plane.xaxis.z", m_plane.XAxis.Z)
      writer.SetDouble("plane.yaxis.x", m_plane.YAxis.X)
      writer.SetDouble("plane.yaxis.y", m_plane.YAxis.Y)
      writer.SetDouble("plane.yaxis.z", m_plane.YAxis.Z)
      Return True
    End Function
    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements ITransform.Read
      Dim pt As Point3d
      Dim vx As Vector3d
      Dim vy As Vector3d
      ' The keys must match those used in Write, or the plane is rebuilt from the wrong values.
      pt = New Point3d(reader.GetDouble("plane.origin.x"), reader.GetDouble("plane.origin.y"), reader.GetDouble("plane.origin.z"))
      vx = New Vector3d(reader.GetDouble("plane.xaxis.x"), reader.GetDouble("plane.xaxis.y"), reader.GetDouble("plane.xaxis.z"))
      vy = New Vector3d(reader.GetDouble("plane.yaxis.x"), reader.GetDouble("plane.yaxis.y"), reader.GetDouble("plane.yaxis.z"))
      m_plane = New Plane(pt, vx, vy)
      Return True
    End Function
#End Region

  End Class
End Namespace
