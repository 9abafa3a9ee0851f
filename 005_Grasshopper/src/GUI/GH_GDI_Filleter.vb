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
        Dim nximl As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nximl = 0

        ' When Ortho_Fillet_Segment returns False the corner is left sharp: a line runs from the
        ' corner itself to the middle of the next edge.
        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nximl), radius, rectangle, angle1, angle2) Then
          ' Within a figure GraphicsPath joins each new segment to the end of the previous one,
          ' which fills the gaps between arcs and half edges.
          p.AddArc(rectangle, angle1, angle2)
        Else
          ' Half-edge line: corner (0,0) with next corner (10,0) gives a line to (5,0).
          p.AddLine(CType(corners(i), PointF), New PointF(0.5F * (corners(i).X + corners(nximl).X), 0.5F * (corners(i).Y + corners(nximl).Y)))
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
        Dim nximl As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nximl = 0

        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nximl), radius, rectangle, angle1, angle2) Then
          p.AddArc(rectangle, angle1, angle2)
        Else
          p.AddLine(corners(i), New PointF(0.5F * (corners(i).X + corners(nximl).X), 0.5F * (corners(i).Y + corners(nximl).Y)))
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
        Dim nximl As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nximl = 0

        ' radii is indexed per corner, so it must hold at least corners.Length entries.
        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nximl), radii(i), rectangle, angle1, angle2) Then
          p.AddArc(rectangle, angle1, angle2)
        Else
          p.AddLine(CType(corners(i), PointF), New PointF(0.5F * (corners(i).X + corners(nximl).X), 0.5F * (corners(i).Y + corners(nximl).Y)))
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
        Dim nximl As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nximl = 0

        ' Uses the same segment routine as Orthogonal_Fillet, so for the same corners and radius
        ' the outline is identical.
        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nximl), radius, rectangle, angle1, angle2) Then
          p.AddArc(rectangle, angle1, angle2)
        Else
          p.AddLine(CType(corners(i), PointF), New PointF(0.5F * (corners(i).X + corners(nximl).X), 0.5F * (corners(i).Y + corners(nximl).Y)))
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
        Dim nximl As Integer = i + 1
        If i = 0 Then prev = corners.Length - 1
        If i = corners.Length - 1 Then nximl = 0

        If Ortho_Fillet_Segment(corners(prev), corners(i), corners(nximl), radius, rectangle, angle1, angle2) Then
          p.AddArc(rectangle, angle1, angle2)
        Else
          p.AddLine(corners(i), New PointF(0.5F * (corners(i).X + corners(nximl).X), 0.5F * (corners(i).Y + corners(nximl).Y)))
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
      Next

      Return rPath
    End Function

  End Class

End Namespace
