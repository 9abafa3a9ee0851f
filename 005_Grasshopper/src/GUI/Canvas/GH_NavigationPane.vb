' Renders a small overview bitmap of a document and converts between canvas coordinates and pixels
' in that bitmap. CreateGraphics must run first. It sets Domain, Zoom, Width, Height and Image,
' and the Map and Unmap functions all read those values. Drawing happens in a fixed order: hatched
' background, then wires, then object boxes, so boxes always cover the wires beneath them. Domain
' can also be set from outside, which changes every later mapping but does not redraw Image.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Base


Namespace Grasshopper.GUI.Canvas

  ''' <summary>
  ''' Represents a small view of the Grasshopper Canvas.
  ''' </summary>
  Public Class GH_NavigationPane

    ''' <summary>
    ''' Copied from the bitmap's size once it is created, so it stays zero until CreateGraphics
    ''' succeeds.
    ''' </summary>
    Protected m_width As Integer
    Protected m_height As Integer
    Protected m_image As Bitmap
    ''' <summary>
    ''' Pixels per canvas unit, chosen so the bitmap area is roughly approx_size squared.
    ''' </summary>
    Protected m_zoom As Single
    ''' <summary>
    ''' Canvas-space rectangle that the whole bitmap covers, including the 200-unit padding on each
    ''' side.
    ''' </summary>
    Protected m_domain As RectangleF

    Public ReadOnly Property Zoom As Single
      Get
        Return m_zoom
      End Get
    End Property
    Public ReadOnly Property Width As Integer
      Get
        Return m_width
      End Get
    End Property
    Public ReadOnly Property Height As Integer
      Get
        Return m_height
      End Get
    End Property

    Public ReadOnly Property Image As Bitmap
      Get
        Return m_image
      End Get
    End Property

    Public Property Domain As RectangleF
      Get
        Return m_domain
      End Get
      Set(ByVal value As RectangleF)
        m_domain = value
      End Set
    End Property

    ''' <summary>
    ''' Maps linearly from Domain to pixels. For example, with Domain.X = -200, Domain.Width = 1400
    ''' and Width = 700, x = 500 gives tx = 0.5 and returns 350. Convert.ToInt32 rounds halves to
    ''' the nearest even number.
    ''' </summary>
    Public Function MapX(ByVal x As Integer) As Integer
      Dim tx As Double = (x - Domain.X) / Domain.Width
      Return Convert.ToInt32(tx * Width)
    End Function
    Public Function MapY(ByVal y As Integer) As Integer
      Dim ty As Double = (y - Domain.Y) / Domain.Height
      Return Convert.ToInt32(ty * Height)
    End Function

    ''' <summary>
    ''' Same mapping as the integer overload but without rounding, used for wire grips so curves
    ''' keep sub-pixel positions.
    ''' </summary>
    Public Function MapX(ByVal x As Single) As Single
      Dim tx As Double = (x - Domain.X) / Domain.Width
      Return Convert.ToSingle(tx * Width)
    End Function
    Public Function MapY(ByVal y As Single) As Single
      Dim ty As Double = (y - Domain.Y) / Domain.Height
      Return Convert.ToSingle(ty * Height)
    End Function

    Public Function MapPoint(ByVal pt As Drawing.Point) As Drawing.Point
      Return New Drawing.Point(MapX(pt.X), MapY(pt.Y))
    End Function
    Public Function MapPoint(ByVal pt As Drawing.PointF) As Drawing.PointF
      Return New Drawing.PointF(MapX(pt.X), MapY(pt.Y))
    End Function

    ''' <summary>
    ''' Maps the two opposite corners and takes the difference, so adjacent boxes share mapped edges
    ''' and rounding does not shift their sizes independently.
    ''' </summary>
    Public Function MapRectangle(ByVal rec As Drawing.Rectangle) As Drawing.Rectangle
      Dim orig As Drawing.Point = MapPoint(New Drawing.Point(rec.X, rec.Y))
      Dim term As Drawing.Point = MapPoint(New Drawing.Point(rec.Right, rec.Bottom))
      Return New Drawing.Rectangle(orig.X, orig.Y, term.X - orig.X, term.Y - orig.Y)
    End Function

    ''' <summary>
    ''' Inverse of MapX. With the example values, pixel 350 gives tx = 0.5 and returns -200 + 700 =
    ''' 500. It needs a non-zero Width, which only exists after CreateGraphics.
    ''' </summary>
    Public Function UnmapX(ByVal x As Integer) As Integer
      Dim tx As Double = CDbl(x) / CDbl(Width)
      Return Convert.ToInt32(Domain.X + (tx * Domain.Width))
    End Function
    Public Function UnmapY(ByVal y As Integer) As Integer
      Dim ty As Double = CDbl(y) / CDbl(Height)
      Return Convert.ToInt32(Domain.Y + (ty * Domain.Height))
    End Function

    Public Function UnmapPoint(ByVal pt As Drawing.Point) As Drawing.Point
      Return New Drawing.Point(UnmapX(pt.X), UnmapY(pt.Y))
    End Function
    Public Function UnmapRectangle(ByVal rec As Drawing.Rectangle) As Drawing.Rectangle
      Dim orig As Drawing.Point = UnmapPoint(New Drawing.Point(rec.X, rec.Y))
      Dim term As Drawing.Point = UnmapPoint(New Drawing.Point(rec.Right, rec.Bottom))
      Return New Drawing.Rectangle(orig.X, orig.Y, term.X - orig.X, term.Y - orig.Y)
    End Function

    ''' <summary>
    ''' Returns False without creating a bitmap when the document box is empty, because
    ''' RectangleF.IsEmpty is true when width or height is zero or less. Image, Width, Height and
    ''' Zoom then keep their previous values, but Domain has already been overwritten.
    ''' </summary>
    Public Function CreateGraphics(ByVal def As GH_Document, ByVal approx_size As Integer) As Boolean
      m_domain = def.BoundingBox(False)
      If (Domain.Width < 0) Then Return False
      If (Domain.IsEmpty) Then Return False

      ' Inflate adds 200 to every side, so both width and height grow by 400.
      m_domain.Inflate(200, 200)
      Dim dArea, dArea2 As Single
      dArea = (m_domain.Width * m_domain.Height)
      dArea2 = (approx_size * approx_size)
      ' Zoom is the square root of the target area over the domain area. For example, a 1000 by
      ' 500 domain with approx_size 200 gives sqrt(40000 / 500000) ≈ 0.283, so the bitmap is about
      ' 283 by 141 pixels.
      m_zoom = Convert.ToSingle(Math.Sqrt(CDbl(dArea2 / dArea)))
      m_image = New Bitmap(Convert.ToInt32(Domain.Width * m_zoom), Convert.ToInt32(Domain.Height * m_zoom), System.Drawing.Imaging.PixelFormat.Format24bppRgb)
      m_width = m_image.Width
      m_height = m_image.Height

      ' The Graphics object is disposed after drawing, but the bitmap itself stays in m_image.
      Dim G As Graphics = Graphics.FromImage(m_image)

      Draw_Background(G)
      Draw_Wires(G, def.Attributes)
      Draw_Objects(G, def.Objects)
      G.Dispose()

      Return True
    End Function

    Private Sub Draw_Background(ByVal G As Graphics)
      Dim brush As New HatchBrush(HatchStyle.Cross, GH_GraphicsUtil.Colour_Offset(SystemColors.Control, -10), SystemColors.Control)
      ' Fills one pixel beyond each edge so no undrawn border is left.
      G.FillRectangle(brush, -1, -1, Width + 2, Height + 2)
      brush.Dispose()
    End Sub

    ''' <summary>
    ''' Uses two passes so that every drop shadow lies beneath every box, even where boxes overlap.
    ''' </summary>
    Private Sub Draw_Objects(ByVal G As Graphics, ByVal objs As IList(Of IGH_DocumentObject))
      Dim shadow_brush As New Drawing.SolidBrush(Drawing.Color.FromArgb(50, Drawing.Color.Black))
      Dim selection As New Drawing.SolidBrush(Drawing.Color.GreenYellow)
      Dim normal_brush As New Drawing.SolidBrush(Drawing.Color.FromArgb(180, Drawing.Color.Gray))
      Dim warning_brush As New Drawing.SolidBrush(Drawing.Color.FromArgb(255, 155, 0))
      Dim error_brush As New Drawing.SolidBrush(Drawing.Color.FromArgb(200, 0, 0))

      '--- Draw Drop Shadows FIRST!
      For Each obj As IGH_DocumentObject In objs
        ' Markups, scribbles and groups get no shadow.
        If (TypeOf (obj) Is Special.GH_Markup) Then Continue For
        If (TypeOf (obj) Is Special.GH_Scribble) Then Continue For
        If (TypeOf (obj) Is Special.GH_Group) Then Continue For

        Dim r As Drawing.Rectangle = GH_Convert.ToRectangle(obj.Attributes.Bounds)
        r = MapRectangle(r)
        ' The shadow is the mapped box moved 2 pixels right and down.
        r.Offset(2, 2)

        G.FillRectangle(shadow_brush, r)
      Next

      For Each obj As IGH_DocumentObject In objs
        ' Markups draw nothing, scribbles draw as filled paths, and groups are skipped entirely.
        If (TypeOf (obj) Is Special.GH_Markup) Then
        ElseIf (TypeOf (obj) Is Special.GH_Scribble) Then
          Me.RenderScribble(G, DirectCast(obj, Special.GH_Scribble))
        ElseIf (TypeOf (obj) Is Special.GH_Group) Then
          Continue For
        Else
          Dim r As Drawing.Rectangle = GH_Convert.ToRectangle(obj.Attributes.Bounds)
          r = MapRectangle(r)

          ' Selection takes priority over the runtime message level.
          If (obj.Attributes.Selected) Then
            Me.RenderBox(G, r, selection)
          ElseIf (TypeOf (obj) Is IGH_ActiveObject) Then
            Dim iao As IGH_ActiveObject = CType(obj, IGH_ActiveObject)
            ' Active objects at any message level other than Blank, Warning or Error get no box at
            ' all.
            Select Case iao.RuntimeMessageLevel
              Case GH_RuntimeMessageLevel.Blank
                Me.RenderBox(G, r, normal_brush)
              Case GH_RuntimeMessageLevel.Warning
                Me.RenderBox(G, r, warning_brush)
              Case GH_RuntimeMessageLevel.Error
                Me.RenderBox(G, r, error_brush)
              Case Else
            End Select
          Else
            Me.RenderBox(G, r, normal_brush)
          End If
        End If
      Next

      shadow_brush.Dispose()
      selection.Dispose()
      normal_brush.Dispose()
      warning_brush.Dispose()
      error_brush.Dispose()
    End Sub

    ''' <summary>
    ''' Iterates every attribute in the document but only draws for parameters. Each wire runs from
    ''' the parameter's input grip to the output grip of each of its sources.
    ''' </summary>
    Private Sub Draw_Wires(ByVal G As Graphics, ByVal atts As IList(Of IGH_Attributes))
      For Each att As IGH_Attributes In atts
        Dim param As IGH_Param = TryCast(att.DocObject, IGH_Param)
        If (param Is Nothing) Then Continue For

        Dim gh_pt As PointF = MapPoint(att.InputGrip)
        Dim gh_sel As Boolean = att.Selected

        For Each source As IGH_Param In param.Sources
          Dim sg_pt As PointF = MapPoint(source.Attributes.OutputGrip)
          Dim sg_sel As Boolean = source.Attributes.Selected

          Me.RenderWire(G, gh_pt, sg_pt, gh_sel, sg_sel)
        Next source
      Next att
    End Sub

    ''' <summary>
    ''' Clones the scribble's path so the transform below changes only the copy, never the
    ''' scribble's own path.
    ''' </summary>
    Private Sub RenderScribble(ByVal G As Graphics, ByVal scribble As Special.GH_Scribble)

      Dim path As GraphicsPath = DirectCast(scribble.Attributes, Special.GH_ScribbleAttributes).ScribblePath
      If (path Is Nothing) Then Return
      path = DirectCast(path.Clone(), GraphicsPath)

      Dim bbox As Rectangle = GH_Convert.ToRectangle(path.GetBounds())
      Dim bbox_mapped As Rectangle = MapRectangle(bbox)

      ' Builds a matrix from three corners of the mapped box (top-left, top-right, bottom-left),
      ' which sends the path's canvas bounds onto the mapped box.
      Dim trans As New System.Drawing.Drawing2D.Matrix(bbox, New Point() {New Point(bbox_mapped.X, bbox_mapped.Y), New Point(bbox_mapped.Right, bbox_mapped.Y), New Point(bbox_mapped.X, bbox_mapped.Bottom)})

      path.Transform(trans)

      G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      G.FillPath(Brushes.Black, path)
      path.Dispose()
      trans.Dispose()

    End Sub

    Private Sub RenderBox(ByVal G As Graphics, ByVal box As Drawing.Rectangle, ByVal brush As Drawing.Brush)
      ' Antialiasing is turned off so box edges land on whole pixels.
      G.SmoothingMode = Drawing2D.SmoothingMode.None
      G.FillRectangle(brush, box)

      ' Boxes of 2 pixels or less in either direction get no bevel, because it would fill the
      ' whole box.
      If (box.Height > 2) AndAlso (box.Width > 2) Then
        Dim lightPn As New Drawing.Pen(Drawing.Color.FromArgb(100, Drawing.Color.White))
        Dim darkPn As New Drawing.Pen(Drawing.Color.FromArgb(50, Drawing.Color.Black))

        G.DrawRectangle(lightPn, box.X + 1, box.Y + 1, box.Width - 1, box.Height - 1)
        G.DrawRectangle(darkPn, box.X, box.Y, box.Width - 1, box.Height - 1)
        lightPn.Dispose()
        darkPn.Dispose()
      End If

      ' The black outline is drawn last, over the bevel. DrawRectangle covers one pixel past the
      ' filled right and bottom edges.
      G.DrawRectangle(Drawing.Pens.Black, box)
    End Sub

    Private Sub RenderWire(ByVal G As Graphics, ByVal A As Drawing.PointF, ByVal B As Drawing.PointF, ByVal A_sel As Boolean, ByVal B_sel As Boolean)
      ' When the painter returns no path, no wire is drawn.
      Dim w_path As Drawing2D.GraphicsPath = GH_Painter.ConnectionPath(A, B, GH_WireDirection.Left, GH_WireDirection.Right)
      If (w_path Is Nothing) Then Return

      Dim w_pen As Drawing.Pen = New Drawing.Pen(Drawing.Color.FromArgb(150, Drawing.Color.Black), 1.0F)
      G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      G.DrawPath(w_pen, w_path)
      w_pen.Dispose()
      w_path.Dispose()
    End Sub

  End Class

End Namespace
