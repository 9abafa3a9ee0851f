' Builds the geometry for a page-curl effect, where the corner at an anchor point is folded over
' to a tip point, and hands it out as GDI+ paths and brushes. The constructor stores both points
' and solves every construction point once. The fold line is the perpendicular bisector of anchor
' and tip, the curled edges are circular arcs, and the crease is a line tangent to both arcs. Each
' drawing property builds a new path or brush from those shared fields on every read, so it always
' reflects the solved state.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Rhino.Geometry

Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI
  ''' <summary>
  ''' The single-letter fields are construction points in canvas pixel space with Z = 0. Any point
  ''' the solver does not reach stays Unset.
  ''' </summary>
  Public Class GH_PageCurl

#Region "Geometry Data Members"
    Private A As Point3d = Point3d.Unset  ' The top-left corner location
    Private B As Point3d = Point3d.Unset  ' The page curl tip location
    Private M As Point3d = Point3d.Unset  ' The midline point
    Private F0 As Point3d = Point3d.Unset  ' The tip extremity on the X edge
    Private K0 As Point3d = Point3d.Unset  ' The crease point on the X edge
    Private X0 As Point3d = Point3d.Unset  ' The extremity of the X plane
    Private Y0 As Point3d = Point3d.Unset  ' The start of the X plane
    Private S0 As Point3d = Point3d.Unset  ' The start of the shadow plane
    Private B0 As Point3d = Point3d.Unset  ' The outside corner of the backside
    Private T0 As Vector3d = Vector3d.Unset  ' The outside tangent at K0

    Private F1 As Point3d = Point3d.Unset  ' The tip extremity on the Y edge
    Private K1 As Point3d = Point3d.Unset  ' The crease point on the Y edge
    Private X1 As Point3d = Point3d.Unset  ' The extremity of the Y plane
    Private Y1 As Point3d = Point3d.Unset  ' The start of the Y plane
    Private S1 As Point3d = Point3d.Unset  ' The start of the shadow plane
    Private B1 As Point3d = Point3d.Unset  ' The outside corner of the backside
    Private T1 As Vector3d = Vector3d.Unset  ' The outside tangent at K1
#End Region

    Public Sub New(anchor As System.Drawing.Point, tip As System.Drawing.Point)
      ' The tip is clamped to at least one pixel right of and below the anchor, so the bisector
      ' crosses both axis lines through A. For example, anchor (10,10) and tip (5,40) becomes tip
      ' (11,40).
      tip.X = Math.Max(tip.X, anchor.X + 1)
      tip.Y = Math.Max(tip.Y, anchor.Y + 1)
      A = New Point3d(anchor.X, anchor.Y, 0)
      B = New Point3d(tip.X, tip.Y, 0)
      ' A failure while solving is swallowed. Points assigned before the failure keep their values
      ' and the rest stay Unset.
      Try
        SolveCurlGeometry()
      Catch ex As Exception
      End Try
    End Sub

#Region "Geometry Calculations"

    Private Sub SolveCurlGeometry()
      ' Worked example: A (0,0), B (100,100) gives M (50,50) and bisector x+y=100. So X0 =
      ' (100,0), X1 = (0,100), F0 = (100,90), Y0 = (190,0), and A0 is a quarter circle about
      ' (190,90) with radius 90.
      M = (A + B) / 2

      Dim AB As Vector3d = B - A
            ' AB rotated 90°, so BisectBM is the perpendicular bisector of A and B, which is the
            ' fold line.
            Dim BM As Vector3d = New Vector3d(-AB.Y, AB.X, 0)
            Dim AX As Line = New Line(A, Vector3d.XAxis)
            Dim AY As Line = New Line(A, Vector3d.YAxis)
            Dim BisectBM As Line = New Line(M, BM)
            X0 = LLX(AX, BisectBM)
      X1 = LLX(AY, BisectBM)

      ' F0 and F1 lie 10% of the way from the tip toward each fold end. They mark where the flat
      ' tip gives way to the arcs.
      F0 = B + 0.1 * (X0 - B)
      F1 = B + 0.1 * (X1 - B)

            '	Solve outer circles
            Y0 = X0 + (X0.DistanceTo(F0) * Vector3d.XAxis)
      Y1 = X1 + (X1.DistanceTo(F1) * Vector3d.YAxis)

      Dim A0 As Arc = New Arc(Y0, -Vector3d.XAxis, F0)
      Dim A1 As Arc = New Arc(Y1, -Vector3d.YAxis, F1)

            'Solve inner circles
            SolveAATT(A0, A1, K0, K1)

            Dim Crease As Line = New Line(K0, K1)
            Dim CreaseMove As Vector3d = Crease.UnitTangent
            CreaseMove.Rotate(Math.PI / 2, Vector3d.ZAxis)
            ' The crease is shifted sideways by 75% of its distance to B. Its intersections with
            ' the two axis lines then give the outer corners B0 and B1 of the backside shadow.
            CreaseMove *= 0.75 * Crease.DistanceTo(B, False)
      Crease.Transform(Transform.Translation(CreaseMove))

      B0 = LLX(Crease, AX)
      B1 = LLX(Crease, AY)

            'Outside tangents
            T0 = A0.TangentAt(A0.ClosestParameter(K0))
            T1 = A1.TangentAt(A1.ClosestParameter(K1))

            'shadow points
            S0 = Y0 + (CurlShadowSize * Vector3d.XAxis)
      S1 = Y1 + (CurlShadowSize * Vector3d.YAxis)

      ' The shadow point on the longer fold side is rebuilt so that the segment S0–S1 runs
      ' parallel to the crease K0–K1. With equal sides, as in the 100×100 example, S1 is the one
      ' recomputed.
      If X0.DistanceTo(Y0) > X1.DistanceTo(Y1) Then
        S0 = LLX(AX, New Line(S1, K0 - K1))
      Else
        S1 = LLX(AY, New Line(S0, K1 - K0))
      End If

    End Sub

    ''' <summary>
    ''' Solve the circle to circle tangent problem in 3d.
    ''' </summary>
    ''' <param name="A0">First circle.</param>
    ''' <param name="A1">Second circle.</param>
    ''' <param name="K0">First K point.</param>
    ''' <param name="K1">Second K point that is consistent with K0.</param>
    Private Shared Sub SolveAATT(A0 As Arc, A1 As Arc, ByRef K0 As Point3d, ByRef K1 As Point3d)
      ' The arc midpoints serve as the fallback K points. They are also the reference used to pick
      ' between the two tangent candidates.
      K0 = A0.MidPoint
      K1 = A1.MidPoint

            ' Radii within 0.1 of each other are treated as equal, so the midpoints are kept. In
            ' the 100×100 example both radii are 90.
            If Not (Math.Abs(A0.Radius - A1.Radius) < 0.1) Then
                'Construct offset planes
                Dim Q0 As Point3d = A0.Center + (A0.Radius * Vector3d.YAxis)
                Dim Q1 As Point3d = A1.Center + (A1.Radius * Vector3d.YAxis)

                ' Nod is where the line through the centres meets the line through points offset
                ' by each radius. That point is the external centre of similarity, which both
                ' outer tangents pass through.
                Dim Nod As Point3d = LLX(New Line(A0.Center, A1.Center), New Line(Q0, Q1))
                Dim LN As Double = Nod.DistanceTo(A0.Center)

                ' Rotating the centre-to-centre direction by ±asin(r0/LN) gives the two outer
                ' tangent lines through Nod. The feet of the perpendiculars from each centre are
                ' the tangent points.
                Dim Ang As Double = Math.Asin(A0.Radius / LN)
                Dim Vec0 As Vector3d = A1.Center - A0.Center
                Dim Vec1 As Vector3d = A1.Center - A0.Center
                Vec0.Rotate(Ang, Vector3d.ZAxis)
                Vec1.Rotate(-Ang, Vector3d.ZAxis)

                Dim Crv0 As Line = New Line(Nod, Vec0)
                Dim Crv1 As Line = New Line(Nod, Vec1)

                Dim k00 As Point3d = Crv0.ClosestPoint(A0.Center, False)
                Dim k01 As Point3d = Crv0.ClosestPoint(A1.Center, False)
                Dim k10 As Point3d = Crv1.ClosestPoint(A0.Center, False)
                Dim k11 As Point3d = Crv1.ClosestPoint(A1.Center, False)

                Dim Dist0 As Double = k00.DistanceTo(K0) + k01.DistanceTo(K1)
                Dim Dist1 As Double = k10.DistanceTo(K0) + k11.DistanceTo(K1)

                ' Of the two tangent lines, the one whose touch points lie nearer the arc
                ' midpoints wins.
                If Dist0 < Dist1 Then
                    K0 = k00
                    K1 = k01
                Else
                    K0 = k10
                    K1 = k11
                End If
            End If

    End Sub

    ''' <summary>
    ''' Intersects the two lines as infinite lines with zero tolerance. It returns the average of
    ''' the closest point on each line, which is the crossing point when both lie in the plane.
    ''' </summary>
    Private Shared Function LLX(L0 As Line, L1 As Line) As Point3d
      Dim ta, tb As Double
      Rhino.Geometry.Intersect.Intersection.LineLine(L0, L1, ta, tb, 0, False)
      Return 0.5 * (L0.PointAt(ta) + L1.PointAt(tb))
    End Function

    ''' <summary>
    ''' Drops Z and narrows to Single for GDI+.
    ''' </summary>
    Private Shared Function ToPt(pt As Point3d) As PointF
      Return New PointF(Convert.ToSingle(pt.X), Convert.ToSingle(pt.Y))
    End Function

#End Region

    ''' <summary>
    ''' Labels the main construction points and draws the tip, crease and arc chords in translucent
    ''' dark red, for inspecting the solved layout.
    ''' </summary>
    Public Sub RenderTopology(g As Graphics)

      RenderTag(g, A, "A")
      RenderTag(g, B, "B")
      RenderTag(g, M, "M")
      RenderTag(g, X0, "X0")
      RenderTag(g, X1, "X1")
      RenderTag(g, Y0, "Y0")
      RenderTag(g, Y1, "Y1")
      RenderTag(g, K0, "K0")
      RenderTag(g, K1, "K1")
      RenderTag(g, F0, "F0")
      RenderTag(g, F1, "F1")

      Dim Pen As New Pen(Color.FromArgb(100, Color.DarkRed))

      g.DrawLine(Pen, ToPt(F1), ToPt(B))
      g.DrawLine(Pen, ToPt(B), ToPt(F0))
      g.DrawLine(Pen, ToPt(K0), ToPt(K1))
      g.DrawLine(Pen, ToPt(F0), ToPt(K0))
      g.DrawLine(Pen, ToPt(F1), ToPt(K1))
      g.DrawLine(Pen, ToPt(K1), ToPt(Y1))
      g.DrawLine(Pen, ToPt(K0), ToPt(Y0))


      Pen.Dispose()

    End Sub

    Private Sub RenderTag(g As Graphics, pt As Point3d, text As String)
      Dim fnt As Font = GH_FontServer.Small
      Dim sz As SizeF = g.MeasureString(text, fnt)
      ' The label is centred on the point by subtracting half its measured size.
      g.DrawString(text, fnt, Brushes.Black, Convert.ToSingle(pt.X - 0.5 * sz.Width), Convert.ToSingle(pt.Y - 0.5 * sz.Height))
    End Sub

#Region "Drawing Properties"
    Public ReadOnly Property CurlTip As PointF
      Get
        Return ToPt(B)
      End Get
    End Property

    ''' <summary>
    ''' Open outline from Y1 via F1, the tip and F0 back to Y0.
    ''' </summary>
    Public ReadOnly Property CurlEdge As GraphicsPath
      Get
        Dim Path As GraphicsPath = New GraphicsPath

        GH_GraphicsUtil.AppendArc(Y1, F1, (X1 - Y1), Path)

        Path.AddLine(ToPt(F1), ToPt(B))
        Path.AddLine(ToPt(B), ToPt(F0))

        GH_GraphicsUtil.AppendArc(F0, Y0, (F0 - B), Path)

        Return Path
      End Get
    End Property

    ''' <summary>
    ''' Closed flap region: arc K0 to F0, tip, arc F1 to K1, then back along the crease.
    ''' </summary>
    Public ReadOnly Property CurlPath As GraphicsPath
      Get
        Dim Path As GraphicsPath = New GraphicsPath

        GH_GraphicsUtil.AppendArc(K0, F0, T0, Path)

        Path.AddLine(ToPt(F0), ToPt(B))
        Path.AddLine(ToPt(B), ToPt(F1))

        GH_GraphicsUtil.AppendArc(F1, K1, (F1 - B), Path)

        Path.AddLine(ToPt(K1), ToPt(K0))

        Path.CloseFigure()

        Return Path
      End Get
    End Property

    Public ReadOnly Property CurlBrush As Brush
      Get
        ' The gradient runs from K0 to its foot on a line through the tip parallel to S0–S1. The
        ' bell at 0.3 puts the lightest grey near the crease side, and TileFlipXY mirrors the
        ' gradient beyond its ends.
        Dim crv As New Line(B, S0 - S1)
        Dim p0 As PointF = ToPt(K0)
        Dim p1 As PointF = ToPt(crv.ClosestPoint(K0, False))

        Dim l As New LinearGradientBrush(p0, p1, Color.FromArgb(210, 210, 210), Color.FromArgb(240, 240, 240))
        l.SetSigmaBellShape(0.3F, 1.0F)
        l.WrapMode = WrapMode.TileFlipXY

        Return l

      End Get
    End Property

    Private ReadOnly Property CurlShadowSize As Double
      Get
        ' The shadow depth is 10% of the anchor–tip distance, for example about 14.1 px for the
        ' 100×100 case.
        Return (0.1 * A.DistanceTo(B))
      End Get
    End Property

    ''' <summary>
    ''' Closed region between the crease, both outer arcs and the shadow base S0–S1.
    ''' </summary>
    Public ReadOnly Property CurlShadowPath As GraphicsPath
      Get
        Dim Path As GraphicsPath = New GraphicsPath

        GH_GraphicsUtil.AppendArc(K0, Y0, -T0, Path)
        Path.AddLine(ToPt(Y0), ToPt(S0))
        Path.AddLine(ToPt(S0), ToPt(S1))
        Path.AddLine(ToPt(S1), ToPt(Y1))

        GH_GraphicsUtil.AppendArc(Y1, K1, (X1 - Y1), Path)

        Path.AddLine(ToPt(K1), ToPt(K0))
        Path.CloseFigure()

        Return Path
      End Get
    End Property

    Public ReadOnly Property CurlShadowBrush As Brush
      Get

        Dim Crease As Line = New Line(K0, K1)
        Dim ClosestK As Point3d = Crease.ClosestPoint(B, False)
        Dim Base As Line = New Line(S0, S1)
        Dim ClosestS As Point3d = Base.ClosestPoint(B, False)
        ' ClosestS is pushed one pixel further from the crease. p0 mirrors it through ClosestK, so
        ' the bell at 0.5 makes the crease darkest (alpha 150) and fades to clear on both sides.
        Dim ShadDir As Vector3d = ClosestS - ClosestK
        ShadDir.Unitize()
        ClosestS += ShadDir

        Dim p0 As PointF = ToPt(ClosestK + (ClosestK - ClosestS))
        Dim p1 As PointF = ToPt(ClosestS)

        Dim l As LinearGradientBrush = New LinearGradientBrush(p0, p1, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(150, 0, 0, 0))
        l.SetSigmaBellShape(0.5F, 1.0F)
        l.WrapMode = WrapMode.TileFlipXY

        Return l
      End Get
    End Property

    ''' <summary>
    ''' The region from the anchor along both axis lines and around the curl outline through the
    ''' tip.
    ''' </summary>
    Public ReadOnly Property BackgroundPath As GraphicsPath
      Get
        Dim Path As GraphicsPath = New GraphicsPath

        Path.AddLine(ToPt(A), ToPt(Y0))
        GH_GraphicsUtil.AppendArc(Y0, F0, (A - Y0), Path)
        Path.AddLine(ToPt(F0), ToPt(B))
        Path.AddLine(ToPt(B), ToPt(F1))
        GH_GraphicsUtil.AppendArc(F1, Y1, (F1 - B), Path)
        Path.AddLine(ToPt(Y1), ToPt(A))
        Path.CloseFigure()

        Return Path
      End Get
    End Property

    ''' <summary>
    ''' Closed backside shadow: B1 to B0, on to Y0, arc to K0, crease, arc K1 to Y1, and back.
    ''' </summary>
    Public ReadOnly Property BackgroundShadowPath As GraphicsPath
      Get
        Dim Path As GraphicsPath = New GraphicsPath
        Path.AddLine(ToPt(B1), ToPt(B0))
        Path.AddLine(ToPt(B0), ToPt(Y0))
        GH_GraphicsUtil.AppendArc(Y0, K0, (X0 - Y0), Path)
        Path.AddLine(ToPt(K0), ToPt(K1))
        GH_GraphicsUtil.AppendArc(K1, Y1, -T1, Path)
        Path.AddLine(ToPt(Y1), ToPt(B1))
        Path.CloseFigure()

        Return Path
      End Get
    End Property

    Public ReadOnly Property BackgroundShadowBrush As Brush
      Get

        Dim crv As New Line(B0, B1)
        Dim p0, p1 As PointF
        ' Uses whichever of Y0 or Y1 lies farther from B0–B1. The gradient then fades from clear
        ' on that line to alpha 150 at the chosen point.
        If crv.DistanceTo(Y0, False) > crv.DistanceTo(Y1, False) Then
          p0 = ToPt(crv.ClosestPoint(Y0, False))
          p1 = ToPt(Y0)
        Else
          p0 = ToPt(crv.ClosestPoint(Y1, False))
          p1 = ToPt(Y1)
        End If
        Return New LinearGradientBrush(p0, p1, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(150, 0, 0, 0)) With {.WrapMode = WrapMode.TileFlipXY}

      End Get
    End Property

    ''' <summary>
    ''' Same outline as BackgroundPath, except that the first arc is handed X0 − Y0 rather than A −
    ''' Y0.
    ''' </summary>
    Public ReadOnly Property CurlInterior As GraphicsPath
      Get
        Dim Path As GraphicsPath = New GraphicsPath

        Path.AddLine(ToPt(A), ToPt(Y0))
        GH_GraphicsUtil.AppendArc(Y0, F0, (X0 - Y0), Path)
        Path.AddLine(ToPt(F0), ToPt(B))
        Path.AddLine(ToPt(B), ToPt(F1))
        GH_GraphicsUtil.AppendArc(F1, Y1, (F1 - B), Path)
        Path.AddLine(ToPt(Y1), ToPt(A))
        Path.CloseFigure()

        Return Path
      End Get
    End Property
#End Region

  End Class
End Namespace
