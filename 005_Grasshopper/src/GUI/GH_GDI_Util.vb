' Builds GDI+ outline paths around groups of rectangles and polylines. FilletBoxOutline passes the
' boxes to BoxUnion, which calls SimplifyBoxes to reduce them to non-overlapping scan rectangles.
' BoxUnion then traces each outline by walking box corners through four mutually recursive Move
' functions that share one growing point list. FilletPolyline rounds the corners of each traced
' figure using Freeform_Fillet_Segment and SegmentAnglePoint. FilletRectangle and Freeform_Blob
' draw single rounded boxes and metaball blobs, and GH_GDI_PolyArc collects line and arc segments,
' with Nothing as a figure break, for conversion into one GraphicsPath.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Rhino.Geometry

Namespace Grasshopper.GUI

  Public NotInheritable Class GH_GDI_Util

    ''' <summary>
    ''' Private, so the class cannot be instantiated and is used only through its shared functions.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns Nothing when no box has a non-zero area, because BoxUnion then yields Nothing; a
    ''' figure that FilletPolyline cannot build (fewer than two points) is skipped.
    ''' </summary>
    Public Shared Function FilletBoxOutline(boxes As IEnumerable(Of Rectangle), radius As Integer) As GraphicsPath
      If (boxes Is Nothing) Then Throw New ArgumentNullException("boxes")

      Dim outline As List(Of Drawing.Point()) = BoxUnion(boxes)
      If (outline Is Nothing) Then Return Nothing

      Dim path As GraphicsPath = New GraphicsPath()
      For Each figure As Drawing.Point() In outline
        Dim fig_path As GraphicsPath = FilletPolyline(figure, radius)
        If (Not fig_path Is Nothing) Then
          path.AddPath(fig_path, True)
          ' AddPath copies the figure's data into path, so the temporary path can be disposed
          ' straight away.
          fig_path.Dispose()
        End If
      Next

      Return path
    End Function

#Region "box union algorithm"

    ''' <summary>
    ''' Each traced figure starts at a box's (Left, Bottom) corner and first climbs that box's left
    ''' edge. It ends when the walk reaches its start point again, so each array repeats its first
    ''' point at the end, which FilletPolyline treats as a closed figure.
    ''' </summary>
    Public Shared Function BoxUnion(rectangles As IEnumerable(Of Drawing.Rectangle)) As List(Of Drawing.Point())

      Dim boxesT As Drawing.Rectangle() = SimplifyBoxes(rectangles)
      If (boxesT Is Nothing) Then Return Nothing


      Dim outlines As List(Of Drawing.Point()) = New List(Of Drawing.Point())
      ' Drawing.Point does not implement IComparable, so the sorted dictionary needs PointComparer
      ' to order its keys.
      Dim used_corners As SortedDictionary(Of Drawing.Point, Integer) = New SortedDictionary(Of Drawing.Point, Integer)(New PointComparer())

      For q As Integer = 0 To boxesT.Length - 1

        Dim bb As Drawing.Rectangle = boxesT(q)

        'Get the BottomLeft corner
        Dim start_corner As Drawing.Point = New Drawing.Point(bb.X, bb.Bottom)
        ' A box whose start corner already lies on a traced outline is skipped, so an outline
        ' shared by several boxes is emitted only once.
        If (used_corners.ContainsKey(start_corner)) Then Continue For

        'Start a new outline.
        Dim figure_points As List(Of Drawing.Point) = New List(Of Drawing.Point)()
        ' The outline list is filled in place by the recursive Move functions below.
        figure_points.Add(start_corner)

        'Work out which corners we are amongst.
        Dim finished As Boolean = BoxUnion_MoveUp(start_corner, boxesT, q, figure_points)

        'Add all figure corners to the used_corners dictionary.
        For r As Integer = 0 To figure_points.Count - 1
          ' Corners shared between figures keep the index of the first figure that reached them.
          If (Not used_corners.ContainsKey(figure_points(r))) Then
            used_corners.Add(figure_points(r), q)
          End If
        Next

        'Simplify the figure.
        For j As Integer = figure_points.Count - 2 To 1 Step -1
          ' The loop walks backwards so that RemoveAt does not shift points not yet visited; the
          ' first and last points are never removed. For example, (0,10),(0,5),(0,0) loses (0,5).
          If (figure_points(j).X = figure_points(j - 1).X AndAlso figure_points(j).X = figure_points(j + 1).X) Then
            figure_points.RemoveAt(j)
            Continue For
          End If

          If (figure_points(j).Y = figure_points(j - 1).Y AndAlso figure_points(j).Y = figure_points(j + 1).Y) Then
            figure_points.RemoveAt(j)
            Continue For
          End If
        Next

        ' When the start point lies in the middle of a straight edge (it is collinear with its
        ' successor and with the point before the closing duplicate), the duplicate end point is
        ' dropped. The start is then moved to that earlier point, so the loop opens and closes at
        ' a true corner.
        If (figure_points.Count > 5) Then

          Dim a As Drawing.Point = figure_points(0)
          Dim b As Drawing.Point = figure_points(1)
          Dim c As Drawing.Point = figure_points(figure_points.Count - 2)

          If (a.X = b.X AndAlso a.X = c.X) OrElse (a.Y = b.Y AndAlso a.Y = c.Y) Then
            figure_points.RemoveAt(figure_points.Count - 1)
            figure_points(0) = figure_points(figure_points.Count - 1)
          End If
        End If

        outlines.Add(figure_points.ToArray())
      Next

      Return outlines
    End Function

    ''' <summary>
    ''' Orders points by X, then by Y; two points compare equal only when both coordinates match.
    ''' </summary>
    Private Class PointComparer
      Implements IComparer(Of Drawing.Point)

      ''' <summary>
      ''' For example, (3,9) sorts before (4,0), and (3,1) sorts before (3,9).
      ''' </summary>
      Public Function Compare(A As Drawing.Point, B As Drawing.Point) As Integer Implements IComparer(Of Drawing.Point).Compare

        If (A.X < B.X) Then
          Return -1
        ElseIf (A.X > B.X) Then
          Return 1
        ElseIf (A.Y < B.Y) Then
          Return -1
        ElseIf (A.Y > B.Y) Then
          Return 1
        End If

        Return 0
      End Function
    End Class

    ''' <summary>
    ''' Adds the current box's top-left corner. If another box has its bottom edge at that Y and the
    ''' same left edge, the walk keeps climbing that box. If such a box spans the corner from the
    ''' left, the walk turns left along its bottom. Otherwise the walk turns right along the current
    ''' top edge. The first matching box in array order wins.
    ''' </summary>
    Private Shared Function BoxUnion_MoveUp(p0 As Drawing.Point, boxes As Rectangle(), box_idx As Integer, outline As List(Of Drawing.Point)) As Boolean
      'Move from the p0 to the corners "above" us.
      Dim p1 As Drawing.Point = New Drawing.Point(boxes(box_idx).Left, boxes(box_idx).Top)
      outline.Add(p1)

      'Check that we're not back to start.
      If (outline(0) = p1) Then
        Return True
      End If

      For q As Integer = 0 To boxes.Length - 1

        If (q = box_idx) Then Continue For

        If (boxes(q).Bottom <> p1.Y) Then Continue For

        If (boxes(q).Left = p1.X) Then
          Return BoxUnion_MoveUp(p1, boxes, q, outline)
        ElseIf (boxes(q).Left < p1.X AndAlso boxes(q).Right >= p1.X) Then
          Return BoxUnion_MoveLeft(p1, boxes, q, outline)
        End If
      Next

      Return BoxUnion_MoveRight(p1, boxes, box_idx, outline)
    End Function

    ''' <summary>
    ''' Walks right along the current box's top edge from p0. Among boxes whose bottom lies on that
    ''' edge and whose left side falls in (p0.X, p1.X], the nearest one interrupts the edge. For
    ''' example, on an edge from x=0 to 100 at y=50, a box with Left=40 and Bottom=50 sends the walk
    ''' to (40,50) and then up.
    ''' </summary>
    Private Shared Function BoxUnion_MoveRight(p0 As Drawing.Point, boxes As Rectangle(), box_idx As Integer, outline As List(Of Drawing.Point)) As Boolean

      Dim p1 As Drawing.Point = New Drawing.Point(boxes(box_idx).Right, boxes(box_idx).Top)
      Dim best As Integer = Integer.MaxValue
      Dim best_idx As Integer = -1

      For q As Integer = 0 To boxes.Length - 1

        If (q = box_idx) Then Continue For

        If (boxes(q).Bottom <> p1.Y) Then Continue For
        If (boxes(q).Left <= p0.X) Then Continue For
        If (boxes(q).Right <= p0.X) Then Continue For
        If (boxes(q).Left > p1.X) Then Continue For

        Dim delta As Integer = boxes(q).Left - p0.X
        If (delta < best) Then
          best = delta
          best_idx = q
        End If
      Next

      If (best_idx >= 0) Then
        p1 = New Drawing.Point(boxes(best_idx).Left, boxes(best_idx).Bottom)
        outline.Add(p1)

        If (outline(0) = p1) Then Return True

        'Move up!
        Return BoxUnion_MoveUp(p1, boxes, best_idx, outline)
      End If

      ' With no box above the edge, the top-right corner is a convex corner and the walk descends
      ' the right side.
      outline.Add(p1)
      If (outline(0) = p1) Then Return True

      Return (BoxUnion_MoveDown(p1, boxes, box_idx, outline))
    End Function

    ''' <summary>
    ''' Adds the current box's bottom-right corner. A box whose top is at that Y and whose right
    ''' edge is aligned continues the descent. A box spanning that X turns the walk right along its
    ''' top. Otherwise the walk turns left along the current bottom edge.
    ''' </summary>
    Private Shared Function BoxUnion_MoveDown(p0 As Drawing.Point, boxes As Rectangle(), box_idx As Integer, outline As List(Of Drawing.Point)) As Boolean

      Dim p1 As Drawing.Point = New Drawing.Point(boxes(box_idx).Right, boxes(box_idx).Bottom)
      outline.Add(p1)

      If (outline(0) = p1) Then Return True

      For q As Integer = 0 To boxes.Length - 1

        If (q = box_idx) Then Continue For
        If (boxes(q).Top <> p1.Y) Then Continue For
        If (boxes(q).Right = p1.X) Then
          Return BoxUnion_MoveDown(p1, boxes, q, outline)
        ElseIf (boxes(q).Left <= p1.X AndAlso boxes(q).Right >= p1.X) Then
          Return BoxUnion_MoveRight(p1, boxes, q, outline)
        End If
      Next

      Return BoxUnion_MoveLeft(p1, boxes, box_idx, outline)
    End Function

    ''' <summary>
    ''' Walks left along the current box's bottom edge from p0. Among boxes whose top lies on that
    ''' edge with their right side in [p1.X, p0.X], the one whose right side is closest to p0 is
    ''' chosen. The walk then jumps to that box's top-right corner and descends it.
    ''' </summary>
    Private Shared Function BoxUnion_MoveLeft(p0 As Drawing.Point, boxes As Rectangle(), box_idx As Integer, outline As List(Of Drawing.Point)) As Boolean

      Dim p1 As Drawing.Point = New Drawing.Point(boxes(box_idx).Left, boxes(box_idx).Bottom)
      Dim best As Integer = Integer.MaxValue
      Dim best_idx As Integer = -1

      For q As Integer = 0 To boxes.Length - 1

        'Must have a corner on the current y value.
        If (q = box_idx) Then Continue For
        If (boxes(q).Top <> p1.Y) Then Continue For
        If (boxes(q).Right > p0.X) Then Continue For
        If (boxes(q).Right < p1.X) Then Continue For

        'Find closest next box.
        Dim delta As Integer = p0.X - boxes(q).Right
        If (delta < best) Then
          best = delta
          best_idx = q
        End If
      Next

      If (best_idx >= 0) Then

        p1 = New Drawing.Point(boxes(best_idx).Right, boxes(best_idx).Top)
        outline.Add(p1)
        Return (BoxUnion_MoveDown(p1, boxes, best_idx, outline))
      End If

      ' With nothing below the edge, the bottom-left corner is reached. It either closes the
      ' figure or starts a climb up this box's left side.
      outline.Add(p1)
      If (outline(0) = p1) Then Return True

      Return (BoxUnion_MoveUp(p1, boxes, box_idx, outline))
    End Function

#End Region

    ''' <summary>
    ''' Returns Nothing for a null input or when no rectangle has a non-zero area. Each rectangle is
    ''' normalised with Min/Max, so negative sizes are accepted.
    ''' </summary>
    Public Shared Function SimplifyBoxes(boxes As IEnumerable(Of Rectangle)) As Drawing.Rectangle()
      If (boxes Is Nothing) Then Return Nothing

      Dim region As Drawing.Region = New Drawing.Region()
      region.MakeEmpty()

      For Each rec As Rectangle In boxes

        Dim x0 As Integer = Math.Min(rec.Left, rec.Right)
        Dim y0 As Integer = Math.Min(rec.Top, rec.Bottom)
        Dim x1 As Integer = Math.Max(rec.Left, rec.Right)
        Dim y1 As Integer = Math.Max(rec.Top, rec.Bottom)

        If (x0 = x1 OrElse y0 = y1) Then Continue For

        region.Union(Rectangle.FromLTRB(x0, y0, x1, y1))
      Next

      ' GetRegionScans with an identity matrix splits the union into non-overlapping horizontal
      ' bands of rectangles.
      Dim R As Drawing.RectangleF() = region.GetRegionScans(New Drawing2D.Matrix())
      ' The scans array does not depend on the region, so the region can be disposed here.
      region.Dispose()

      If (R Is Nothing) Then Return Nothing
      If (R.Length = 0) Then Return Nothing

      Dim A As Drawing.Rectangle() = New Drawing.Rectangle(R.Length - 1) {}
      For q As Integer = 0 To R.Length - 1

        A(q) = GH_Convert.ToRectangle(R(q))
      Next

      Dim B As Drawing.Rectangle() = New Drawing.Rectangle(A.Length - 1) {}
      ' flag marks scans that have already been absorbed into an earlier merged rectangle.
      Dim flag As Boolean() = New Boolean(A.Length - 1) {}

      Dim i As Integer = -1
      For q As Integer = 0 To A.Length - 1
        If (flag(q)) Then Continue For

        Dim cur As Drawing.Rectangle = A(q)
        For j As Integer = q + 1 To A.Length - 1
          If (flag(j)) Then Continue For
          If (A(j).Left <> cur.Left) Then Continue For
          If (A(j).Right <> cur.Right) Then Continue For
          ' Scans with equal left and right edges that touch above or below are merged. For
          ' example, (0,0,10,5) and (0,5,10,5) become (0,0,10,10). Because cur grows during the
          ' loop, later scans are compared against the grown rectangle.
          If (A(j).Top <> cur.Bottom) AndAlso (A(j).Bottom <> cur.Top) Then Continue For

          cur = Rectangle.Union(cur, A(j))
          flag(j) = True
        Next

        i += 1
        B(i) = cur
      Next

      ' i is the index of the last merged rectangle written, so B is shrunk to the number actually
      ' produced.
      If (i < B.Length - 1) Then
        ReDim Preserve B(i)
      End If

      Return B
    End Function

    ''' <summary>
    ''' Widens the integer points to PointF and delegates to the floating-point overload.
    ''' </summary>
    Public Shared Function FilletPolyline(corners As Drawing.Point(), radius As Integer) As GraphicsPath
      If (corners Is Nothing) Then Throw New ArgumentNullException("corners")

      Dim pf As PointF() = New PointF(corners.Length - 1) {}
      For q As Integer = 0 To corners.Length - 1
        pf(q) = corners(q)
      Next

      Return FilletPolyline(pf, radius)
    End Function

    ''' <summary>
    ''' A null input throws. Fewer than two points gives Nothing, and exactly two points give one
    ''' straight line. When the first point equals the last, the figure is closed and every corner
    ''' is filleted; otherwise the two end points stay sharp.
    ''' </summary>
    Public Shared Function FilletPolyline(corners As PointF(), radius As Single) As GraphicsPath
      If (corners Is Nothing) Then Throw New ArgumentNullException("corners")

      Dim UB As Integer = corners.GetUpperBound(0)
      If (UB < 1) Then Return Nothing

      If (UB = 1) Then
        Dim ph As GraphicsPath = New GraphicsPath()
        Call ph.AddLine(corners(0), corners(1))
        Return ph
      End If

      Dim closed As Boolean = (corners(0) = corners(UB))
      ' The duplicate closing point is dropped so that index wrapping treats the last real point
      ' as the neighbour of the first.
      If closed Then
        Dim C As PointF() = corners.Clone
        Array.Resize(C, C.Length - 1)
        corners = C
        UB = corners.GetUpperBound(0)
      End If

      Dim path As GraphicsPath = New GraphicsPath()
      ' These three values receive the arc produced for each corner by Freeform_Fillet_Segment
      ' through ByRef.
      Dim arc_box As RectangleF = Nothing
      Dim arc_start As Single = Nothing
      Dim arc_sweep As Single = Nothing
      Dim begin_arc As PointF = corners(0)

      For q As Integer = 0 To UB Step +1
        ' Neighbour indices wrap around, which matters only for closed figures, since open ones
        ' skip q=0 and q=UB.
        Dim index0 As Integer = If(q = 0, UB, q - 1)
        Dim index1 As Integer = If(q = UB, 0, q + 1)

        If (closed = False) Then
          If (q = 0) Then
            begin_arc = corners(0)
            Continue For
          End If

          If (q = UB) Then
            path.AddLine(begin_arc, corners(q))
            Continue For
          End If
        End If

        ' When a corner cannot be filleted (parallel segments or segments too short), a straight
        ' line runs to the sharp corner, which becomes the start of the next line.
        If (Not Freeform_Fillet_Segment(corners(index0), corners(q), corners(index1), radius, arc_box, arc_start, arc_sweep)) Then
          path.AddLine(begin_arc, corners(q))
          begin_arc = corners(q)
          Continue For
        End If

        ' At q=0 of a closed figure there is no previous point yet; the gap back to the first arc
        ' is closed by CloseFigure.
        If (q > 0) Then
          path.AddLine(begin_arc, SegmentAnglePoint(arc_box, arc_start))
        End If

        path.AddArc(arc_box, arc_start, arc_sweep)
        ' The next straight segment starts at the arc's end point, recovered from its end angle.
        begin_arc = SegmentAnglePoint(arc_box, arc_start + arc_sweep)
      Next

      If (closed) Then
        path.CloseFigure()
      End If

      Return path
    End Function

    ''' <summary>
    ''' The radius is clamped to half the width and half the height, then doubled into the diameter
    ''' of the arc boxes. For example, a 100x30 box with radius 20 gives r_x=20 and r_y=15, so
    ''' r=30=h, and the result is a stadium with semicircular ends on the left and right.
    ''' </summary>
    Public Shared Function FilletRectangle(box As Rectangle, radius As Integer) As GraphicsPath
      Dim r_x As Integer = Math.Min(box.Width \ 2, radius)
      Dim r_y As Integer = Math.Min(box.Height \ 2, radius)
      Dim r As Integer = Math.Min(r_x, r_y)
      r *= 2

      Dim path As GraphicsPath = New GraphicsPath()
      ' A zero or negative radius, or a box less than 2 units wide or high, gives a plain
      ' rectangle.
      If (r <= 0) Then
        path.AddRectangle(box)
        Return path
      End If

      Dim left As Integer = box.Left
      Dim right As Integer = box.Right
      Dim top As Integer = box.Top
      Dim bottom As Integer = box.Bottom
      Dim w As Integer = box.Width
      Dim h As Integer = box.Height

      ' When the diameter equals both sides, the box is square and becomes a circle. When it
      ' equals only the width, the ends become half circles at the top and bottom.
      If (r = w) Then
        If (r = h) Then
          path.AddEllipse(box)
        Else
          path.AddArc(left, top - 0, w, w, 180, 180)
          path.AddArc(left, bottom - w, w, w, 0, 180)
        End If
      ElseIf (r = h) Then
        path.AddArc(left - 0, top, h, h, 90, 180)
        path.AddArc(right - h, top, h, h, 270, 180)
      Else
        ' Four quarter arcs run clockwise from the top-left. GDI+ joins consecutive arcs of one
        ' figure with straight lines, which form the straight edges.
        path.AddArc(left, top, r, r, 180, 90)
        path.AddArc(right - r, top, r, r, 270, 90)
        path.AddArc(right - r, bottom - r, r, r, 0, 90)
        path.AddArc(left, bottom - r, r, r, 90, 90)
      End If

      path.CloseFigure()
      Return path
    End Function

    Public Shared Function Freeform_Blob(content As IEnumerable(Of RectangleF), padding As Integer, accuracy As Double) As GraphicsPath
      ' Uses SineFallOffSolver with an iso section of 0.5.
      Return Freeform_Blob(content, padding, accuracy, AddressOf GH_Util.MetaBall.GH_Context.SineFallOffSolver, 0.5)
    End Function
    ''' <summary>
    ''' A null content throws. The result is Nothing when there are no boxes or the solver yields no
    ''' surfaces.
    ''' </summary>
    Public Shared Function Freeform_Blob(content As IEnumerable(Of RectangleF), padding As Integer, accuracy As Double, solver As GH_Util.MetaBall.GH_Context.FieldSolver, section As Double) As GraphicsPath
      If (content Is Nothing) Then Throw New ArgumentNullException("content")

      Dim context As GH_Util.MetaBall.GH_Context = New GH_Util.MetaBall.GH_Context
      context.SolverDelegate = solver
      For Each box As RectangleF In content
        Dim x As Double = 0.5 * (box.Left + box.Right)
        Dim y As Double = 0.5 * (box.Top + box.Bottom)
        ' Each box becomes a weight-1 particle at its centre with a radius equal to its diagonal
        ' plus padding; for example, a 30x40 box with padding 5 gives r = 50 + 5 = 55.
        Dim r As Double = Math.Sqrt(box.Width * box.Width + box.Height * box.Height)
        r += padding
        context.AddParticle(x, y, 1.0, r)
      Next

      If context.ParticleCount = 0 Then Return Nothing

      context.Accuracy = accuracy
      Dim surfaces As List(Of GH_Util.MetaBall.GH_IsoSurface) = context.SolveIsoSurfaces(section)
      If surfaces Is Nothing Then Return Nothing
      If surfaces.Count = 0 Then Return Nothing

      Dim blob As GraphicsPath = New GraphicsPath
      For Each surface As GH_Util.MetaBall.GH_IsoSurface In surfaces
        Dim path As GraphicsPath = New GraphicsPath

        ' Consecutive iso points are joined, and CloseAllFigures adds the segment back to the
        ' first point.
        For i As Integer = 0 To surface.Count - 2
          path.AddLine(New PointF(Convert.ToSingle(surface(i).X), Convert.ToSingle(surface(i).Y)), New PointF(Convert.ToSingle(surface(i + 1).X), Convert.ToSingle(surface(i + 1).Y)))
        Next
        path.CloseAllFigures()
        ' connect=False keeps each iso surface as a separate figure.
        blob.AddPath(path, False)
        path.Dispose()
      Next

      Return blob
    End Function

#Region "freeform curves"
    ''' <summary>
    ''' Fillets the corner at S1. It fails when ParallelTo with tolerance 0.05 reports nonzero, when
    ''' either segment is shorter than 1, or when the trim length is below 0.5. The trim length is
    ''' the smaller of the radius and half the shorter segment; for example, segments of 40 and 10
    ''' with radius 8 give 5. Because each corner trims at most half of a segment, the fillets at
    ''' its two ends never overlap. SolveArc then fits the arc from the two tangent points and the
    ''' incoming direction.
    ''' </summary>
    Private Shared Function Freeform_Fillet_Segment(S0 As PointF, S1 As PointF, S2 As PointF, radius As Single, ByRef arc_box As RectangleF, ByRef arc_start As Single, ByRef arc_sweep As Single) As Boolean
      Dim _S0 As Node2 = New Node2(S0.X, S0.Y)
      Dim _S1 As Node2 = New Node2(S1.X, S1.Y)
      Dim _S2 As Node2 = New Node2(S2.X, S2.Y)

      Dim d0 As Vec2 = _S1 - _S0
      Dim d1 As Vec2 = _S2 - _S1

      If (d0.ParallelTo(d1, 0.05) <> 0) Then Return False
      Dim len0 As Double = d0.Length()
      Dim len1 As Double = d1.Length()

      If (len0 < 1.0) OrElse (len1 < 1.0) Then
        Return False
      End If

      Dim l As Double = 0.5 * Math.Min(len0, len1)
      l = Math.Min(l, radius)
      If (l < 0.5) Then
        Return False
      End If

      d0.Unitize()
      d1.Unitize()
      d0 *= l
      d1 *= l

      _S0 = _S1 - d0
      _S2 = _S1 + d1
      Return GH_GraphicsUtil.SolveArc(_S0.x, _S0.y, _S2.x, _S2.y, d0.x, d0.y, arc_box, arc_start, arc_sweep)
    End Function
    ''' <summary>
    ''' Returns the point at angle degrees on the ellipse inscribed in rec; for example, 0 gives
    ''' (X+Width, Y+Height/2).
    ''' </summary>
    Private Shared Function SegmentAnglePoint(rec As RectangleF, angle As Single) As PointF
      Dim x As Single = Convert.ToSingle(Math.Cos(Rhino.RhinoMath.ToRadians(angle)))
      Dim y As Single = Convert.ToSingle(Math.Sin(Rhino.RhinoMath.ToRadians(angle)))

      x = rec.X + 0.5F * rec.Width + 0.5F * x * rec.Width
      y = rec.Y + 0.5F * rec.Height + 0.5F * y * rec.Height

      Return New PointF(x, y)
    End Function
#End Region

  End Class

  ''' <summary>
  ''' Stores an ordered list of Rhino curves, in which Nothing entries mark the end of a figure.
  ''' </summary>
  Public Class GH_GDI_PolyArc
    Private m_segments As List(Of Curve)

    Public Sub New()
      m_segments = New List(Of Curve)
    End Sub

    ''' <summary>
    ''' The new list holds the same curve instances as other; the curves themselves are not
    ''' duplicated.
    ''' </summary>
    Public Sub New(other As GH_GDI_PolyArc)
      m_segments = New List(Of Curve)
      m_segments.AddRange(other.m_segments)
    End Sub


    Public Sub StartNewPath()
      ' In ToPath, a Nothing entry closes the figure built so far.
      m_segments.Add(Nothing)
    End Sub

    Public Sub AppendLine(Ax As Double, Ay As Double, Bx As Double, By As Double)
      AppendLine(New Point3d(Ax, Ay, 0), New Point3d(Bx, By, 0))
    End Sub

    Public Sub AppendLine(A As Point3d, B As Point3d)
      m_segments.Add(New LineCurve(A, B))
    End Sub


    Public Sub AppendArc(Ax As Double, Ay As Double, Bx As Double, By As Double, Tx As Double, Ty As Double)
      AppendArc(New Point3d(Ax, Ay, 0), New Point3d(Bx, By, 0), New Vector3d(Tx, Ty, 0))
    End Sub

    ''' <summary>
    ''' Builds the arc from its start point, its tangent at the start and its end point.
    ''' </summary>
    Public Sub AppendArc(A As Point3d, B As Point3d, Ta As Vector3d)
      Dim arc = New Arc(A, Ta, B)
      AppendArc(arc)
    End Sub

    Public Sub AppendArc3Pt(Ax As Double, Ay As Double, Bx As Double, By As Double, Cx As Double, Cy As Double)
      AppendArc3Pt(New Point3d(Ax, Ay, 0), New Point3d(Bx, By, 0), New Point3d(Cx, Cy, 0))
    End Sub

    ''' <summary>
    ''' Builds the arc through the three points, with B lying on the arc between A and C.
    ''' </summary>
    Public Sub AppendArc3Pt(A As Point3d, B As Point3d, C As Point3d)
      Dim arc = New Arc(A, B, C)
      AppendArc(arc)
    End Sub

    Public Sub AppendArc(Arc As Arc)
      m_segments.Add(New ArcCurve(Arc))
    End Sub

    ''' <summary>
    ''' Each arc is rebuilt from its end points and start tangent through GH_GraphicsUtil.AppendArc.
    ''' Any other curve becomes a straight line between its end points. Z is ignored, and the last
    ''' figure stays open unless StartNewPath was called after it.
    ''' </summary>
    Public Function ToPath() As GraphicsPath
      Dim pth = New GraphicsPath()

      For Each crv In m_segments
        Dim arcCrv = TryCast(crv, ArcCurve)
        If crv Is Nothing Then
          pth.CloseFigure()
        ElseIf arcCrv IsNot Nothing Then
          GH_GraphicsUtil.AppendArc(arcCrv.PointAtStart, arcCrv.PointAtEnd, arcCrv.TangentAtStart, pth)
        Else
          pth.AddLine(Convert.ToSingle(crv.PointAtStart.X), Convert.ToSingle(crv.PointAtStart.Y), Convert.ToSingle(crv.PointAtEnd.X), Convert.ToSingle(crv.PointAtEnd.Y))
        End If
      Next

      Return pth
    End Function

  End Class

End Namespace
