' Prepares curves for offsetting. Each input curve is copied, mapped from the given plane into the
' world XY frame, and broken into simple pieces, which are wrapped as segments in one
' GH_SegmentCurve per input curve. OffsetSamples then gathers the sample point lists from each
' segment curve for a given distance, in input order. The constructor does all of the preparation,
' so later calls only read m_curves. A curve that cannot be broken into at least one valid piece
' aborts construction with an InvalidOperationException.
#Region " References "

Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Collections
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect

#End Region

Namespace Grasshopper.Kernel.Geometry
  Public Class GH_CurveOffset
#Region " Members "

    ''' <summary>
    ''' The plane the curves were mapped out of, kept and exposed through OffsetPlane.
    ''' </summary>
    Private m_plane As Rhino.Geometry.Plane
    ''' <summary>
    ''' Holds one entry per input curve, in input order, each holding the valid exploded pieces of
    ''' that curve.
    ''' </summary>
    Private m_curves As New List(Of GH_SegmentCurve)

#End Region

#Region " Constructors "

    Public Sub New(ByVal curve As Curve, ByVal offsetPlane As Rhino.Geometry.Plane)
      Me.New(New Curve() {curve}, offsetPlane)
    End Sub

    Public Sub New(ByVal curves As IEnumerable(Of Curve), ByVal offsetPlane As Rhino.Geometry.Plane)
      If curves Is Nothing Then Throw New ArgumentNullException("curves")
      ' A valid plane is required because it defines the change of basis applied to every curve.
      If Not offsetPlane.IsValid Then Throw New InvalidOperationException("Plane must be valid")

      m_plane = offsetPlane

      For Each crv As Curve In curves
        'Get a working copy of the curve first.
        Dim C As Curve = crv.DuplicateCurve()

        'Transform the curve to a reference plane (pivot at origin).
        C.Transform(Transform.ChangeBasis(Rhino.Geometry.Plane.WorldXY, offsetPlane))

        'Explode the curve itself.
        Dim LC As List(Of Curve) = New List(Of Curve)
        ' The bracketed codes tell the failures apart: [0] means the explode failed, [1] means it
        ' yielded nothing, and [2] means none of the pieces were valid.
        If Not ExplodeCurve(LC, C) Then
          Throw New InvalidOperationException("curve could not be exploded [0]")
        End If
        If LC.Count = 0 Then
          Throw New InvalidOperationException("curve could not be exploded [1]")
        End If

        Dim SC As New GH_SegmentCurve

        For Each lc2 As Curve In LC
          ' Invalid pieces are dropped silently; construction fails only if every piece is
          ' dropped.
          If lc2.IsValid Then SC.Add(New GH_Segment(lc2))
        Next

        If SC.Count = 0 Then
          Throw New InvalidOperationException("curve could not be exploded [2]")
        End If

        m_curves.Add(SC)
      Next

    End Sub

    ''' <summary>
    ''' Appends the pieces of crv to L and reports success. Polycurves are flattened and recursed
    ''' into. Polylines and curves that convert to polylines become one LineCurve per consecutive
    ''' point pair. Lines and arcs are kept whole. Any other curve is split at its C1
    ''' discontinuities.
    ''' </summary>
    Private Function ExplodeCurve(ByVal L As List(Of Curve), ByVal crv As Curve) As Boolean
      If crv Is Nothing Then Return False

      Dim PC As PolyCurve = TryCast(crv, PolyCurve)
      If PC IsNot Nothing Then
        PC.RemoveNesting()

        Dim CC() As Curve = PC.Explode()
        If CC Is Nothing Then Return False
        If CC.Length = 0 Then Return False

        For Each C As Curve In CC
          ' The results of the recursive calls are ignored, so a sub-curve that fails to explode
          ' adds nothing while the polycurve still reports success.
          ExplodeCurve(L, C)
        Next
        Return True

      Else
        Dim PLC As PolylineCurve = TryCast(crv, PolylineCurve)
        If PLC IsNot Nothing Then

          ' PointCount - 2 is the last start index, so a 4-point polyline yields 3 lines.
          For i As Integer = 0 To PLC.PointCount - 1 - 1
            L.Add(New LineCurve(PLC.Point(i), PLC.Point(i + 1)))
          Next

          Return True

        Else ' Not explodable, but let's see if we can convert it to a polyline
          Dim PLL As Polyline = Nothing
          If crv.TryGetPolyline(PLL) Then ' We can, so explode that
            For i As Integer = 0 To PLL.Count - 1 - 1
              L.Add(New LineCurve(PLL(i), PLL(i + 1)))
            Next
            Return True
          Else ' Not a polyline, so explode at kinks
            Dim Ln As LineCurve = TryCast(crv, LineCurve)  'Do not break up Lines
            If Ln IsNot Nothing Then
              L.Add(Ln.DuplicateCurve())
              Return True
            End If

            Dim Arc As ArcCurve = TryCast(crv, ArcCurve)  'Do not break up Arcs
            If Arc IsNot Nothing Then
              L.Add(Arc.DuplicateCurve())
              Return True
            End If

            ' Convert to nurbs, and then break at all kinks
            Dim NC As NurbsCurve = crv.ToNurbsCurve()
            If NC Is Nothing Then
              Return False
            Else
              Dim t0 As Double = NC.Domain.Min
              Dim t1 As Double = NC.Domain.Max
              ' Records the piece count before splitting so the code can tell whether the kink
              ' loop added any pieces.
              Dim tx As Integer = L.Count
              Dim tn As Double
              ' Each discontinuity tn found after t0 closes the span [t0, tn], which is trimmed
              ' out of a copy, and then t0 moves on to tn.
              While NC.GetNextDiscontinuity(Continuity.C1_locus_continuous, t0, t1, tn)
                Dim d As New Interval(t0, tn)
                ' Spans shorter than 1e-10 in parameter length are skipped, but t0 still advances
                ' past them.
                If d.Length < 1.0E-10 Then
                  ' do not include super short curves
                  t0 = tn
                  Continue While
                End If
                Dim nc2 As Curve = NC.DuplicateCurve()
                nc2 = nc2.Trim(d)
                If nc2.IsValid Then
                  L.Add(nc2)
                End If
                t0 = tn
              End While

              ' If the loop added no pieces, the whole NURBS curve is kept as a single piece.
              If L.Count = tx Then
                L.Add(NC)
              End If

              Return True
            End If
          End If
        End If
      End If
    End Function

#End Region

#Region " Properties "

    Public ReadOnly Property OffsetPlane() As Rhino.Geometry.Plane
      Get
        Return m_plane
      End Get
    End Property

#End Region

#Region " Methods "

    Public Function OffsetSamples(ByVal distance As Double) As List(Of Point3dList)
      Dim rc As List(Of Point3dList) = New List(Of Point3dList)

      For Each bucket As GH_SegmentCurve In m_curves
        ' Each segment curve produces its own point lists, and they are appended in input order.
        rc.AddRange(bucket.OffsetSamples(distance))
      Next

      Return rc
    End Function

    Public Function Offset(ByVal distance As Double, ByVal corner As GH_CurveOffsetCorner) As List(Of Curve)
      Dim rc As New List(Of Curve)
      For Each bucket As GH_SegmentCurve In m_curves
      Next

      Return rc
    End Function

#End Region

  End Class
End Namespace
