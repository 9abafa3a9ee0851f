Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports GH_Util.MetaBall

Namespace Grasshopper.GUI

  Partial Public NotInheritable Class GH_GDI_Filleter

    ''' <summary>
    ''' All members are Shared, so the constructor is private to prevent instances.
    ''' </summary>
    Private Sub New()
      ' This class cannot be instantiated
    End Sub

    ' Fillet utilities

    ''' <summary>
    ''' Produces a GraphicsPath of orthogonally filleted corners.
    ''' </summary>
    ''' <param name="corners">Corner locations. This array is NOT checked.</param>
    ''' <param name="radius">Fillet radius. -1 indicates a sharp corner.</param>
    ''' <returns>A new closed GraphicsPath. Note that the path Need not be disposed after use.</returns>
    Public Shared Function Orthogonal_Fillet(ByVal corners() As Point, ByVal radius As Integer) As GraphicsPath

      Dim rectangle As Rectangle
      Dim angle1 As Integer, angle2 As Integer
      Dim p As New GraphicsPath

      For i As Integer = 0 To corners.Length - 1

        ' Indices wrap around so the polygon is closed. With 4 corners, corner 0 uses neighbours 3
        ' and 1, and corner 3 uses 2 and 0.
        Dim prev As Integer = i - 1
        Dim nxt As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nxt = 0

        ' When Ortho_Fillet_Segment returns False the corner is left sharp: a line runs from the
        ' corner itself to the middle of the next edge.
        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nxt), radius, rectangle, angle1, angle2) Then
          ' Within a figure GraphicsPath joins each new segment to the end of the previous one,
          ' which fills the gaps between arcs and half edges.
          p.AddArc(rectangle, angle1, angle2)
        Else
          ' Half-edge line: corner (0,0) with next corner (10,0) gives a line to (5,0).
          p.AddLine(CType(corners(i), PointF), New PointF(0.5F * (corners(i).X + corners(nxt).X), 0.5F * (corners(i).Y + corners(nxt).Y)))
        End If

      Next

      ' Joins the end of the last segment back to the start of the first.
      p.CloseFigure()
      Return p

    End Function

    ''' <summary>
    ''' Produces a GraphicsPath of orthogonally filleted corners.
    ''' </summary>
    ''' <param name="corners">Corner locations. This array is NOT checked.</param>
    ''' <param name="radius">Fillet radius. -1 indicates a sharp corner.</param>
    ''' <returns>A new closed GraphicsPath. Note that the path Need not be disposed after use.</returns>
    Public Shared Function Orthogonal_Fillet(ByVal corners() As PointF, ByVal radius As Integer) As GraphicsPath

      Dim rectangle As RectangleF
      Dim angle1 As Single, angle2 As Single
      Dim p As New GraphicsPath

      For i As Integer = 0 To corners.Length - 1

        Dim prev As Integer = i - 1
        Dim nxt As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nxt = 0

        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nxt), radius, rectangle, angle1, angle2) Then
          p.AddArc(rectangle, angle1, angle2)
        Else
          p.AddLine(corners(i), New PointF(0.5F * (corners(i).X + corners(nxt).X), 0.5F * (corners(i).Y + corners(nxt).Y)))
        End If

      Next

      p.CloseFigure()
      Return p

    End Function

    ''' <summary>
    ''' Produces a GraphicsPath of orthogonally filleted corners.
    ''' </summary>
    ''' <param name="corners">Corner locations. This array is NOT checked.</param>
    ''' <param name="radii">Fillet radii. -1 indicates a sharp corner.</param>
    ''' <returns>A new closed GraphicsPath. Note that the path does not need to be disposed after use.</returns>
    Public Shared Function Orthogonal_Fillet(ByVal corners() As Point, ByVal radii() As Integer) As GraphicsPath

      Dim rectangle As Rectangle
      Dim angle1 As Integer, angle2 As Integer
      Dim p As New GraphicsPath

      For i As Integer = 0 To corners.Length - 1

        Dim prev As Integer = i - 1
        Dim nxt As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nxt = 0

        ' radii is indexed per corner, so it must hold at least corners.Length entries.
        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nxt), radii(i), rectangle, angle1, angle2) Then
          p.AddArc(rectangle, angle1, angle2)
        Else
          p.AddLine(CType(corners(i), PointF), New PointF(0.5F * (corners(i).X + corners(nxt).X), 0.5F * (corners(i).Y + corners(nxt).Y)))
        End If

      Next

      p.CloseFigure()
      Return p

    End Function

    ''' <summary>
    ''' Produces a GraphicsPath of orthogonally filleted corners.
    ''' </summary>
    ''' <param name="corners">Corner locations. This array is NOT checked.</param>
    ''' <param name="radius">Fillet radius. -1 indicates a sharp corner.</param>
    ''' <returns>A new closed GraphicsPath. Note that the path Need not be disposed after use.</returns>
    Public Shared Function Freeform_Fillet(ByVal corners() As Point, ByVal radius As Integer) As GraphicsPath

      Dim rectangle As Rectangle
      Dim angle1 As Integer, angle2 As Integer
      Dim p As New GraphicsPath

      For i As Integer = 0 To corners.Length - 1

        Dim prev As Integer = i - 1
        Dim nxt As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nxt = 0

        ' Uses the same segment routine as Orthogonal_Fillet, so for the same corners and radius
        ' the outline is identical.
        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nxt), radius, rectangle, angle1, angle2) Then
          p.AddArc(rectangle, angle1, angle2)
        Else
          p.AddLine(CType(corners(i), PointF), New PointF(0.5F * (corners(i).X + corners(nxt).X), 0.5F * (corners(i).Y + corners(nxt).Y)))
        End If

      Next

      p.CloseFigure()
      Return p

    End Function

    ''' <summary>
    ''' Produces a GraphicsPath of orthogonally filleted corners.
    ''' </summary>
    ''' <param name="corners">Corner locations. This array is NOT checked.</param>
    ''' <param name="radius">Fillet radius. -1 indicates a sharp corner.</param>
    ''' <returns>A new closed GraphicsPath. Note that the path Need not be disposed after use.</returns>
    Public Shared Function Freeform_Fillet(ByVal corners() As PointF, ByVal radius As Single) As GraphicsPath

      Dim rectangle As RectangleF
      Dim angle1 As Single, angle2 As Single
      Dim p As New GraphicsPath

      For i As Integer = 0 To corners.Length - 1

        Dim prev As Integer = i - 1
        Dim nxt As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nxt = 0

        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nxt), radius, rectangle, angle1, angle2) Then
          p.AddArc(rectangle, angle1, angle2)
        Else
          p.AddLine(corners(i), New PointF(0.5F * (corners(i).X + corners(nxt).X), 0.5F * (corners(i).Y + corners(nxt).Y)))
        End If

      Next

      p.CloseFigure()
      Return p

    End Function

    ''' <summary>
    ''' Blends a set of rectangles to form an organically filleted closed graphics path.
    ''' </summary>
    ''' <param name="content">Content of blob.</param>
    ''' <returns>A GraphicsPath instance, or Nothing if no outline could be computed.</returns>
    Public Shared Function Freeform_Blob(ByVal content As IEnumerable(Of RectangleF), ByVal accuracy As Double) As GraphicsPath
      ' Defaults to the sine fall-off solver with a section value of 0.5.
      Return Freeform_Blob(content, accuracy, AddressOf GH_Context.SineFallOffSolver, 0.5)
    End Function

    ''' <summary>
    ''' Blends a set of rectangles to form an organically filleted closed graphics path.
    ''' </summary>
    ''' <param name="content">Content of blob.</param>
    ''' <returns>A GraphicsPath instance, or Nothing if no outline could be computed.</returns>
    Public Shared Function Freeform_Blob(ByVal content As IEnumerable(Of RectangleF), ByVal accuracy As Double, ByVal solver As GH_Context.FieldSolver, ByVal section As Double) As GraphicsPath
      ' Null content throws; empty content returns Nothing further down.
      If content Is Nothing Then Throw New ArgumentNullException("content")

      Dim mbc As New GH_Context
      mbc.SolverDelegate = solver

      For Each rec As RectangleF In content
        Dim x As Double = 0.5 * (rec.Left + rec.Right)
        Dim y As Double = 0.5 * (rec.Top + rec.Bottom)
        ' Particle size is the rectangle diagonal plus 20. A 30 by 40 rectangle gives 50 + 20 =
        ' 70.
        Dim [dim] As Double = Math.Sqrt(rec.Width * rec.Width + rec.Height * rec.Height) + 20
        mbc.AddParticle(x, y, 1, [dim])
      Next

      ' Checked before solving so an empty sequence never reaches the solver.
      If mbc.ParticleCount = 0 Then Return Nothing
      mbc.Accuracy = accuracy

      Dim lIso As List(Of GH_IsoSurface) = mbc.SolveIsoSurfaces(section)
      ' A null result and an empty list both yield Nothing, so callers only need one check.
      If lIso Is Nothing Then Return Nothing
      If lIso.Count = 0 Then Return Nothing

      Dim rPath As GraphicsPath = New GraphicsPath
      For Each iso As GH_IsoSurface In lIso
        Dim lPath As GraphicsPath = New GraphicsPath
        ' Stops at Count - 2 so each line joins point i to i + 1. A contour with fewer than two
        ' points adds no lines. The edge from the last point back to the first comes from
        ' CloseAllFigures.
        For i As Integer = 0 To iso.Count - 2
          lPath.AddLine( _
            New PointF(Convert.ToSingle(iso(i).X), Convert.ToSingle(iso(i).Y)), _
            New PointF(Convert.ToSingle(iso(i + 1).X), Convert.ToSingle(iso(i + 1).Y)) _
          )
        Next

        lPath.CloseAllFigures()
        ' False keeps each contour its own figure, so separate blobs are not linked by a
        ' connecting line.
        rPath.AddPath(lPath, False)
        lPath.Dispose()
      Next

      Return rPath
    End Function

    ''' <summary>
    ''' The fillet arc at corner c1 between the legs from c0 and to c2: its box, start angle and
    ''' sweep (GDI+ degrees). The radius is limited to half the shorter leg. False for a negative
    ''' radius, a straight corner or legs too short for an arc.
    ''' </summary>
    Private Shared Function Ortho_Fillet_Segment(ByVal c0 As PointF, ByVal c1 As PointF, ByVal c2 As PointF, ByVal radius As Single, ByRef box As RectangleF, ByRef angle1 As Single, ByRef angle2 As Single) As Boolean
      If radius <= 0 Then Return False
      Dim l0 As Single = CSng(Math.Sqrt((c1.X - c0.X) ^ 2 + (c1.Y - c0.Y) ^ 2))
      Dim l1 As Single = CSng(Math.Sqrt((c2.X - c1.X) ^ 2 + (c2.Y - c1.Y) ^ 2))
      If l0 < 1 OrElse l1 < 1 Then Return False
      Dim u0 As New PointF((c1.X - c0.X) / l0, (c1.Y - c0.Y) / l0)
      Dim u1 As New PointF((c2.X - c1.X) / l1, (c2.Y - c1.Y) / l1)
      Dim cross As Single = u0.X * u1.Y - u0.Y * u1.X
      If Math.Abs(cross) < 0.01 Then Return False
      Dim r As Single = Math.Min(radius, 0.5F * Math.Min(l0, l1))
      ' The centre lies r back along the incoming leg and r along the outgoing one.
      Dim centre As New PointF(c1.X - u0.X * r + u1.X * r, c1.Y - u0.Y * r + u1.Y * r)
      box = New RectangleF(centre.X - r, centre.Y - r, 2 * r, 2 * r)
      angle1 = CSng(Math.Atan2(-u1.Y, -u1.X) * 180.0 / Math.PI)
      angle2 = If(cross > 0, 90.0F, -90.0F)
      Return True
    End Function
    Private Shared Function Ortho_Fillet_Segment(ByVal c0 As Point, ByVal c1 As Point, ByVal c2 As Point, ByVal radius As Integer, ByRef box As Rectangle, ByRef angle1 As Integer, ByRef angle2 As Integer) As Boolean
      Dim boxF As RectangleF
      Dim a1, a2 As Single
      If Not Ortho_Fillet_Segment(CType(c0, PointF), CType(c1, PointF), CType(c2, PointF), CSng(radius), boxF, a1, a2) Then Return False
      box = Rectangle.Round(boxF)
      angle1 = CInt(a1)
      angle2 = CInt(a2)
      Return True
    End Function

  End Class

End Namespace
