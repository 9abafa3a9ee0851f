' A polyline facet that caches a center point and a radius, the largest distance from that center
' to any vertex. Both are computed lazily on the first read of MidPoint or Radius, and a NaN
' radius marks the cache as stale, so code that edits the vertices should call DestroyCaches
' before reading them again. CleanUp merges near-coincident neighbouring vertices and closes the
' loop.
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Geometry.Voronoi

  Public Class Cell3Facet
    Inherits Polyline

#Region "members"
    Private m_original As Boolean 'Turned on for incoming facets
    Private m_center As Point3d 'the "center" point of this facet
    Private m_radius As Double 'something similar to the radius of the circle emanating from the midpoint
#End Region

#Region "constructors"
    Public Sub New()
      m_original = False
      m_center = Point3d.Origin
      m_radius = Double.NaN
    End Sub

    Public Sub New(pts As IEnumerable(Of Point3d))
      MyBase.New(pts)
      m_original = False
      m_center = Point3d.Origin
      m_radius = Double.NaN
    End Sub

    Public Sub New(other As Cell3Facet)
      MyBase.New(other)
      m_original = False
      m_center = Point3d.Origin
      m_radius = Double.NaN
      ' The cache state is copied as well, so a stale source gives a stale copy and a valid source
      ' gives a copy that needs no recomputation.
      m_original = other.m_original
      m_center = other.m_center
      m_radius = other.m_radius
    End Sub
#End Region

#Region "properites"
    Public Property Original() As Boolean
      Get
        Return m_original
      End Get
      Set(value As Boolean)
        m_original = value
      End Set
    End Property

    Public ReadOnly Property MidPoint() As Point3d
      Get
        If (Double.IsNaN(m_radius)) Then
          ComputeCaches()
        End If
        Return m_center
      End Get
    End Property

    Public ReadOnly Property Radius() As Double
      Get
        If (Double.IsNaN(m_radius)) Then
          ComputeCaches()
        End If
        Return m_radius
      End Get
    End Property

#End Region

#Region "methods"
    ''' <summary>
    ''' Only the radius is reset, because the center is recomputed along with it on the next read.
    ''' </summary>
    Public Sub DestroyCaches()
      m_radius = Double.NaN
    End Sub

    Private Sub ComputeCaches()
      ' With no vertices the radius stays NaN, so every read tries again and MidPoint returns
      ' whatever center was last stored.
      If (Me.Count = 0) Then Return
      m_center = CenterPoint()
      m_radius = 0
      ' The radius is the largest vertex distance. With center (1,1) and square corners (0,0) to
      ' (2,2), each corner is about 1.414 away.
      For i As Int32 = 0 To Me.Count - 1
        Dim dist As Double = m_center.DistanceTo(Me(i))
        m_radius = Math.Max(m_radius, dist)
      Next
    End Sub

    Public Sub CleanUp(tolerance As Double, ByRef minDistance As Double)
      'remove dupe endpts
      minDistance = Double.MaxValue
      ' The loop walks backward so that removing index i+1 never shifts points still to be
      ' visited, and of a close pair the later point is dropped. minDistance ends as the smallest
      ' gap kept, or MaxValue if none is kept.
      For i As Int32 = Me.Count - 2 To 0 Step -1
        Dim dist As Double = Me(i).DistanceTo(Me(i + 1))
        If (dist <= tolerance) Then
          Me.RemoveAt(i + 1)
          Continue For
        End If
        minDistance = Math.Min(minDistance, dist)
      Next
      ' With tolerance 0.01, the points (0,0),(0,0.001),(1,0) become (0,0),(1,0), and then (0,0)
      ' is appended because the ends are 1 apart.
      If (Me.First.DistanceTo(Me.Last) > tolerance) Then
        Call Me.Add(Me.First)
      End If
    End Sub
#End Region

  End Class
End Namespace
