' Works with a set of RhinoCommon curves and a GDI+ bitmap with its GH_MemoryBitmap data. The
' constructor unions the bounding boxes of all given curves and throws when no valid box results.
' CurveToPath flattens a curve into 2D points by sampling each span. Dispose releases the memory
' bitmap before the GDI+ bitmap.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino

Namespace Grasshopper.Kernel.Geometry
  Public Class SamplingRegion
    Implements IDisposable

    Private m_bitmap As Bitmap
    Private m_data As GH_MemoryBitmap
    Private m_disposed As Boolean = False

    Public Sub New(regions As IEnumerable(Of Rhino.Geometry.Curve))
      If regions Is Nothing Then Throw New ArgumentNullException("region")

      Dim bbox As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Unset
      For Each curve As Rhino.Geometry.Curve In regions
        bbox.Union(curve.GetBoundingBox(True))
      Next

      ' Catches both an empty curve sequence and curves that produce no valid box, since the union
      ' starts from Unset.
      If Not bbox.IsValid Then Throw New InvalidOperationException("No valid boundingbox could be computed for the regions")

      Throw New NotImplementedException("This class hasn't been fully implemented yet")
    End Sub

    Private Function CurveToPath(curve As Rhino.Geometry.Curve, ByVal rec0 As RectangleF, ByVal rec1 As RectangleF) As PointF()
      Dim points As New List(Of PointF)
      Dim lastPoint As Point3d = Point3d.Unset

      For s As Integer = 0 To curve.SpanCount - 1
        Dim span As Rhino.Geometry.Interval = curve.SpanDomain(s)
        ' A zero-length span would only yield samples at one parameter.
        If span.Length = 0 Then Continue For

        ' Takes 101 samples per span; / is floating division, so t = 50 gives parameter 0.5 of the
        ' span.
        For t As Integer = 0 To 100
          Dim param As Double = span.ParameterAt(t / 100)
          Dim point As Point3d = curve.PointAt(param)

          ' The first sample always differs from Unset. After that, only consecutive repeats are
          ' skipped, such as the end of one span equalling the start of the next.
          If point <> lastPoint Then
            lastPoint = point
            ' Z is discarded and coordinates are narrowed to Single.
            points.Add(New PointF(Convert.ToSingle(point.X), Convert.ToSingle(point.Y)))
          End If
        Next
      Next

      Return points.ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      ' Finalization is suppressed because managed cleanup has already run.
      GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.m_disposed Then
        If disposing Then
          If m_data IsNot Nothing Then
            m_data.Release(False)
            m_data = Nothing
          End If

          If m_bitmap IsNot Nothing Then
            m_bitmap.Dispose()
            m_bitmap = Nothing
          End If
        End If
      End If
      ' Marking disposed after the first call keeps later calls from releasing anything twice.
      Me.m_disposed = True
    End Sub

  End Class
End Namespace
