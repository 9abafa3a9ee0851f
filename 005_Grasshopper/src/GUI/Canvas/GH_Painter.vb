' Renders every layer of its owning GH_Canvas: the background fill, the grid and origin shadow,
' each document object through its attributes, selection and diagnostic overlays, placeholder
' messages, and the wires between parameters. Drawing goes through the owner's current Graphics,
' so these methods belong inside a paint pass. They draw in canvas coordinates under the Graphics
' transform, except DrawPivots and DrawNoDocumentMessage, which reset it to draw in screen pixels
' and then restore it. A wire follows one path: DrawConnection culls it with ConnectionVisible,
' shapes it with ConnectionPath, styles it through GenerateWirePen and GenerateWirePen_Fill, then
' disposes path and pen. The shared DrawingFailCount limits how many object drawing errors are
' logged across all painters.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Graphics
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI.Canvas
Imports Rhino


Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' GH_Painter is the low-level rendering component for GH_Canvas.
  ''' Every canvas painting operation is launched from here!
  ''' </summary>
  Public Class GH_Painter

#Region "members"
    ''' <summary>
    ''' The canvas whose Graphics, Viewport and Document every drawing method reads; it is set once
    ''' in the constructor.
    ''' </summary>
    Private m_canvas As GH_Canvas
    Private m_paranoid_mode As Boolean = False
    ''' <summary>
    ''' Shared by all painters. DrawMiddleGround logs an error while this is zero or more and then
    ''' decrements it, so at most eleven errors (10 down to 0) are written per session.
    ''' </summary>
    Private Shared DrawingFailCount As Integer = 10
#End Region

    ''' <summary>
    ''' Don't forget, there can only be one GH_Painter per GH_Canvas!
    ''' </summary>
    ''' <param name="owner">GH_Canvas owner</param>
    Public Sub New(ByVal owner As GH_Canvas)
      ' A missing owner is reported through Tracing.Assert. Drawing depends on m_canvas, so a
      ' painter needs its canvas from construction on.
      If (owner Is Nothing) Then
        Tracing.Assert(New Guid("{C0AC4B93-B8D0-4fdd-9492-6215B1453E6D}"), "GH_Painter cannot be constructed without a GH_Canvas.")
      End If
      m_canvas = owner
    End Sub

#Region "Helper methods"
    ''' <summary>Whether wires show the kind of data they carry (the Canvas:FancyWires setting).</summary>
    Public Shared ReadOnly Property FancyWires As Boolean
      Get
        Return CentralSettings.CanvasFancyWires
      End Get
    End Property

    ''' <summary>
    ''' Classifies a data structure by its shape. Nothing, empty or zero paths give null, and so
    ''' does one path with no items. One path with one item gives item, and one path with three
    ''' items gives list. Two or more paths give tree.
    ''' </summary>
    Public Shared Function DetermineWireType(ByVal target As IGH_Structure) As GH_WireType
      If (target Is Nothing OrElse target.IsEmpty) Then Return GH_WireType.null
      Select Case target.PathCount
        Case 0 : Return GH_WireType.null
        Case 1
          If (target.Branch(0).Count = 0) Then Return GH_WireType.null
          If (target.Branch(0).Count = 1) Then Return GH_WireType.item
          Return GH_WireType.list
      End Select
      Return GH_WireType.tree
    End Function
    ''' <summary>
    ''' Returns the canvas's Graphics each time it is read, so it follows whatever surface the
    ''' canvas is currently painting on.
    ''' </summary>
    Friend ReadOnly Property Graphics() As Graphics
      Get
        Return m_canvas.Graphics
      End Get
    End Property
#End Region

#Region "draw background"
    ''' <summary>
    ''' Fills only the visible region of the viewport, so the cost does not grow with the size of
    ''' the document.
    ''' </summary>
    Public Sub DrawBackground(ByVal viewport As GH_Viewport)
      Dim vr As RectangleF = viewport.VisibleRegion

      Select Case m_canvas.DrawingMode
        Case GH_CanvasMode.Thumbnail
          ' Thumbnails get a plain system colour with no grid or shadow.
          m_canvas.Graphics.FillRectangle(SystemBrushes.ControlLight, vr)

        Case Else
          If GH_Skin.canvas_mono Then
            Dim brush As New SolidBrush(GH_Skin.canvas_mono_color)
            m_canvas.Graphics.FillRectangle(brush, vr)
            brush.Dispose()
          Else
            ' The order matters: the grid is drawn over the fill, and the origin shadow and edge
            ' lines are drawn over the grid.
            DrawCanvasFill(viewport, vr)
            DrawCanvasGrid(viewport, vr)
            DrawCanvasShadowEdge(viewport, vr)
          End If

      End Select
    End Sub

#End Region

#Region "draw objects"

    ''' <summary>
    ''' Marks an object whose rendering threw with a dark red box and two diagonals. Its own
    ''' exceptions are swallowed so the marking cannot break the drawing loop.
    ''' </summary>
    Private Shared Sub DrawFailedObject(ByVal g As Graphics, ByVal bounds As RectangleF)
      Try
        g.DrawRectangle(Pens.DarkRed, bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        g.DrawLine(Pens.DarkRed, bounds.Left, bounds.Top, bounds.Right, bounds.Bottom)
        g.DrawLine(Pens.DarkRed, bounds.Left, bounds.Bottom, bounds.Right, bounds.Top)
      Catch ex As Exception

      End Try
    End Sub
    ''' <summary>
    ''' Draws one channel for every document object, in document order. Each object is wrapped in
    ''' its own Try, so one failing object is logged and crossed out while the rest still draw.
    ''' </summary>
    Public Sub DrawMiddleGround(ByVal doc As GH_Document, ByVal channel As GH_CanvasChannel)
      If (doc Is Nothing) Then Return
      Dim g As Graphics = m_canvas.Graphics
      If (g Is Nothing) Then Return

      ' High quality smoothing and crisp text are set once here, before any object renders.
      g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      g.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      Try
        For i As Integer = 0 To doc.ObjectCount - 1
          Dim obj As IGH_DocumentObject = Nothing
          Try
            obj = doc.Objects(i)
            ' Only the Objects channel is culled by visibility; other channels render every
            ' object.
            If (channel = GH_CanvasChannel.Objects) Then
              Dim bounds As RectangleF = obj.Attributes.Bounds
              ' The margin is a tenth of the larger side. For 100 by 40 bounds it is 10 units, so
              ' an object just outside the view is still drawn.
              If (Not m_canvas.Viewport.IsVisible(bounds, Math.Max(bounds.Width * 0.1F, bounds.Height * 0.1F))) Then Continue For
            End If
            obj.Attributes.RenderToCanvas(m_canvas, channel)
          Catch ex As Exception
            ' obj may still be Nothing if the Objects lookup itself failed, hence the "?"
            ' placeholders.
            If DrawingFailCount >= 0 Then
              RhinoApp.WriteLine(String.Format("Error during canvas drawing ({0}):", DrawingFailCount))
              RhinoApp.WriteLine("  Object Name → " & If(obj Is Nothing, "?", obj.Name))
              RhinoApp.WriteLine("  Object Guid → " & If(obj Is Nothing, "?", obj.InstanceGuid.ToString()))
              RhinoApp.WriteLine("  Message → " & ex.Message)
              RhinoApp.WriteLine("  Source → " & ex.Source)
              RhinoApp.WriteLine()
              DrawingFailCount -= 1
            End If

            ' After a failure the object is crossed out at its bounds, whether or not the failure
            ' was logged.
            If (obj IsNot Nothing AndAlso obj.Attributes IsNot Nothing) Then DrawFailedObject(g, obj.Attributes.Bounds)
          End Try
        Next i
      Catch ex As Exception
      End Try

    End Sub

    ''' <summary>
    ''' Marks every attribute's pivot with a cross in screen pixels: a 3 px white stroke under a 1
    ''' px black stroke, with arms of 3 px at any zoom.
    ''' </summary>
    Public Sub DrawPivots(ByVal doc As GH_Document)
      Dim old_transform As Matrix = m_canvas.Graphics.Transform
      Dim current_zoom As Single = old_transform.Elements(0)
      ' With the transform reset, pivots are projected through the viewport by hand and drawn in
      ' screen space. The saved transform is restored at the end.
      m_canvas.Graphics.ResetTransform()

      Dim pivot_pen As New Pen(Color.White, 3.0F)
      pivot_pen.StartCap = LineCap.Square
      pivot_pen.EndCap = LineCap.Square
      Dim cross_pen As New Pen(Color.Black, 1.0F)
      Dim pivot_size As Single = 3.0F

      For Each element As IGH_Attributes In doc.Attributes
        Dim p_pivot As Point = GH_Convert.ToPoint(m_canvas.Viewport.ProjectPoint(element.Pivot))

        m_canvas.Graphics.DrawLine(pivot_pen, p_pivot.X, p_pivot.Y - pivot_size, p_pivot.X, p_pivot.Y + pivot_size)
        m_canvas.Graphics.DrawLine(pivot_pen, p_pivot.X - pivot_size, p_pivot.Y, p_pivot.X + pivot_size, p_pivot.Y)

        m_canvas.Graphics.DrawLine(cross_pen, p_pivot.X, p_pivot.Y - pivot_size, p_pivot.X, p_pivot.Y + pivot_size)
        m_canvas.Graphics.DrawLine(cross_pen, p_pivot.X - pivot_size, p_pivot.Y, p_pivot.X + pivot_size, p_pivot.Y)
      Next

      pivot_pen.Dispose()
      cross_pen.Dispose()

      m_canvas.Graphics.Transform = old_transform
    End Sub

    ''' <summary>
    ''' For each selected attribute whose object is a parameter, draws translucent cones from its
    ''' output grip to every recipient.
    ''' </summary>
    Public Sub DrawRecipientLinks(ByVal doc As GH_Document)
      For Each obj As IGH_Attributes In doc.Attributes
        If (obj.Selected) Then
          If (TypeOf (obj.DocObject) Is IGH_Param) Then DrawRecipientLinks(DirectCast(obj.DocObject, IGH_Param))
        End If
      Next
    End Sub

    Protected Sub DrawRecipientLinks(ByVal param As IGH_Param)
      ' The outline width is the viewport's ZoomInverse, so its width is set per zoom level rather
      ' than fixed in canvas units.
      Dim linkPen As New Pen(Color.DarkMagenta, m_canvas.Viewport.ZoomInverse)
      Dim linkBrush As New SolidBrush(Color.FromArgb(100, Color.Magenta))
      For Each recipient As IGH_Param In param.Recipients

        Dim rec As Rectangle = GH_Convert.ToRectangle(recipient.Attributes.Bounds)
        ' Inflating the recipient bounds by 2 units keeps the cone edge clear of the recipient's
        ' outline.
        rec.Inflate(2, 2)

        Dim cone As GraphicsPath = GH_GraphicsUtil.BoxViewCone(param.Attributes.OutputGrip, rec)
        ' BoxViewCone may return Nothing, and that recipient is then skipped.
        If (cone IsNot Nothing) Then

          m_canvas.Graphics.FillPath(linkBrush, cone)
          m_canvas.Graphics.DrawPath(linkPen, cone)

          cone.Dispose()
        End If

      Next recipient
      linkPen.Dispose()
      linkBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Writes each active object's solution phase above it as a diagnostic. Nothing is drawn while
    ''' the horizontal scale of the transform is below 0.8, where the text would be unreadable.
    ''' </summary>
    Public Sub DrawStateFlags(ByVal doc As GH_Document)
      If (m_canvas.Graphics.Transform.Elements(0) < 0.8F) Then Return

      For Each obj As IGH_DocumentObject In doc.Objects
        If (TypeOf (obj) Is IGH_ActiveObject) Then
          Dim component As IGH_ActiveObject = DirectCast(obj, IGH_ActiveObject)

          Dim rec As RectangleF = component.Attributes.Bounds
          ' The label band is 20 units tall and sits directly above the object. Bounds with a top
          ' of 100 give a band from 80 to 100, and the text is centred and aligned to that band's
          ' bottom.
          rec.Height = 20
          rec.Y -= rec.Height

          Select Case component.Phase
            Case GH_SolutionPhase.Blank
              m_canvas.Graphics.DrawString("Blank", GH_FontServer.StandardItalic, Brushes.DarkRed, rec, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Far))
            Case GH_SolutionPhase.Collected
              m_canvas.Graphics.DrawString("Collected", GH_FontServer.StandardItalic, Brushes.DarkRed, rec, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Far))
            Case GH_SolutionPhase.Collecting
              m_canvas.Graphics.DrawString("Collecting", GH_FontServer.StandardItalic, Brushes.DarkRed, rec, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Far))
            Case GH_SolutionPhase.Computed
              m_canvas.Graphics.DrawString("Computed", GH_FontServer.StandardItalic, Brushes.DarkRed, rec, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Far))
            Case GH_SolutionPhase.Computing
              m_canvas.Graphics.DrawString("Computing", GH_FontServer.StandardItalic, Brushes.DarkRed, rec, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Far))
            Case GH_SolutionPhase.Failed
              m_canvas.Graphics.DrawString("Failed", GH_FontServer.StandardItalic, Brushes.DarkRed, rec, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Far))
            Case Else
              m_canvas.Graphics.DrawString("Unknown", GH_FontServer.StandardItalic, Brushes.DarkRed, rec, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Far))
          End Select

        End If
      Next

    End Sub

#End Region

#Region "draw front"
    ''' <summary>
    ''' Fades the whole view and prints a hint in screen coordinates when no document is loaded.
    ''' </summary>
    Public Sub DrawNoDocumentMessage()
      Dim old_transform As Matrix = m_canvas.Graphics.Transform

      m_canvas.Graphics.ResetTransform()

      Dim brsh As New SolidBrush(Color.FromArgb(80, 255, 255, 255))
      ' The fill runs one pixel past every edge so no unpainted border remains after rounding.
      m_canvas.Graphics.FillRectangle(brsh, -1, -1, m_canvas.Viewport.Width + 2, m_canvas.Viewport.Height + 2)

      brsh.Dispose()

      m_canvas.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      Dim base_font As Font = GH_FontServer.NewFont(FontFamily.GenericSerif, 12, FontStyle.Italic)
      m_canvas.Graphics.DrawString("Either drag a new component onto the canvas," & Environment.NewLine & _
      "double click the canvas to create a new component" & Environment.NewLine & _
      "or open an existing document via the menu or the tiles.", base_font, Brushes.Black, 16, 16)
      base_font.Dispose()

      m_canvas.Graphics.Transform = old_transform
    End Sub

    ''' <summary>
    ''' Placeholder painting in the control's own client rectangle: a red vertical gradient and a
    ''' caption.
    ''' </summary>
    Public Sub DrawNULLBuffer()
      Dim g As Graphics = m_canvas.Graphics
      Dim r As Rectangle = m_canvas.ClientRectangle
      Dim brsh2 As New Drawing2D.LinearGradientBrush(r, Color.OrangeRed, Color.DarkRed, LinearGradientMode.Vertical)

      g.FillRectangle(brsh2, m_canvas.ClientRectangle)
      g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias

      Dim txt As String = "This control is inactive during Designmode..."
      Dim fnt As Font = GH_FontServer.NewFont(FontFamily.GenericSansSerif, 12, FontStyle.Bold Or FontStyle.Italic)

      Dim brs_sh As New SolidBrush(Color.FromArgb(50, 0, 0, 0))
      Dim brs_tx As New SolidBrush(Color.FromArgb(255, 0, 0, 0))

      ' The translucent copy is drawn first, 2 px down and right, so the opaque text on top
      ' appears to cast a shadow.
      g.DrawString(txt, fnt, brs_sh, 22, 22)
      g.DrawString(txt, fnt, brs_tx, 20, 20)

      brs_sh.Dispose()
      brs_tx.Dispose()

      brsh2.Dispose()
      fnt.Dispose()
    End Sub

#End Region

#Region "drawing delegates"

    ''' <summary>
    ''' Paints the canvas area: the quadrant where X and Y are both at least zero gets solid colour,
    ''' and everything left of or above the origin gets a hatch of two close tones.
    ''' </summary>
    Private Sub DrawCanvasFill(ByVal VP As GH_Viewport, ByVal pRec As RectangleF)
      Dim solid_color As Color = GH_Skin.canvas_back
      ' A document with an Owner gets a fixed light blue instead of the skin colour.
      If (m_canvas.IsDocument AndAlso m_canvas.Document.Owner IsNot Nothing) Then
        solid_color = Color.FromArgb(165, 185, 235)
      End If

      ' With ZoomFadeLow at 255, zoom_alpha is 0, so the inner factor is 0.94 and the outer is
      ' 1.0. With ZoomFadeLow at 0, both factors are 0.97, the colours match and a solid brush
      ' replaces the hatch.
      Dim zoom_alpha As Double = 1.0 - (GH_Canvas.ZoomFadeLow / 255.0)

      Dim inner_grad_fade As Double = 0.94 + (zoom_alpha * 0.03)
      Dim outer_grad_fade As Double = 1.0 - (zoom_alpha * 0.03)

      Dim icol As Color = GH_GraphicsUtil.ScaleColour(solid_color, inner_grad_fade)
      Dim ocol As Color = GH_GraphicsUtil.ScaleColour(solid_color, outer_grad_fade)
      Dim brsh_solid As Brush = New SolidBrush(solid_color)

      Dim brsh_grad As Brush = Nothing
      If icol = ocol Then
        brsh_grad = New SolidBrush(icol)
      Else
        Dim style As HatchStyle = HatchStyle.DarkUpwardDiagonal
        ' At UI scales above 1.5 a wider hatch is used.
        If (GH_GraphicsUtil.UiScale > 1.5F) Then style = HatchStyle.WideUpwardDiagonal
        brsh_grad = New HatchBrush(style, icol, ocol)
      End If


      Dim X0 As Single = pRec.Left
      Dim X0p As Single = Math.Max(0.0F, X0)
      Dim X1 As Single = pRec.Right

      Dim Y0 As Single = pRec.Top
      Dim Y0p As Single = Math.Max(0.0F, Y0)
      Dim Y1 As Single = pRec.Bottom

      ' Antialiasing is turned off so the adjoining rectangles below meet without blended seams.
      m_canvas.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
      ' If the region lies wholly left of X=0 or wholly above Y=0, it is all hatch. If it lies
      ' wholly right of and below the origin, it is all solid.
      If (X1 < 0.0 Or Y1 < 0.0) Then
        m_canvas.Graphics.FillRectangle(brsh_grad, pRec)
      ElseIf (X0 > 0.0 And Y0 > 0) Then
        m_canvas.Graphics.FillRectangle(brsh_solid, pRec)
      Else

        ' Otherwise the region is split at the origin. For X from -50 to 150 and Y from -20 to 80,
        ' the widths are 50 and 150 and the heights are 20 and 80. That gives three hatched strips
        ' and a 150 by 80 solid block at (0,0). Clip keeps each size within the region.
        Dim hz0_w As Single = Clip(X0p - X0, 0.0F, pRec.Width)
        Dim hz1_w As Single = Clip(X1 - X0p, 0.0F, pRec.Width)
        Dim hz0_h As Single = Clip(Y0p - Y0, 0.0F, pRec.Height)
        Dim hz1_h As Single = Clip(Y1 - Y0p, 0.0F, pRec.Height)

        m_canvas.Graphics.FillRectangle(brsh_grad, X0, Y0, hz0_w, hz0_h)
        m_canvas.Graphics.FillRectangle(brsh_grad, X0, Y0p, hz0_w, hz1_h)
        m_canvas.Graphics.FillRectangle(brsh_grad, X0p, Y0, hz1_w, hz0_h)

        m_canvas.Graphics.FillRectangle(brsh_solid, X0p, Y0p, hz1_w, hz1_h)

      End If

      brsh_grad.Dispose()
      brsh_solid.Dispose()
    End Sub
    ''' <summary>
    ''' Draws a soft shadow band just outside the top and left edges of the canvas's positive
    ''' quadrant, a rounded corner at the origin, and thin edge lines along the axes.
    ''' </summary>
    Private Sub DrawCanvasShadowEdge(ByVal viewport As GH_Viewport, ByVal bounds As RectangleF)

      ' The shadow's alpha fades with zoom. A skin alpha of 80 and a ZoomFadeLow of 128 give 40.
      Dim fade_alpha As Integer = Convert.ToInt32(GH_Skin.canvas_shade.A * (GH_Canvas.ZoomFadeLow / 255.0))
      Dim aShade As Color = Color.FromArgb(fade_alpha, GH_Skin.canvas_shade)
      Dim bShade As Color = Color.FromArgb(0, GH_Skin.canvas_shade)
      Dim edge As Pen

      Dim rec As RectangleF
      Dim gradient As Drawing2D.LinearGradientBrush = Nothing

      Dim s As Integer = GH_Skin.canvas_shade_size
      Dim Xclip As Single = 0.0F
      Dim Yclip As Single = 0.0F

      ' Xclip and Yclip are the origin clamped into the visible region, so the bands start at the
      ' origin or at the region's left or top edge, whichever is further right or lower.
      Xclip = Math.Max(Xclip, bounds.Left)
      Xclip = Math.Min(Xclip, bounds.Right)

      Yclip = Math.Max(Yclip, bounds.Top)
      Yclip = Math.Min(Yclip, bounds.Bottom)

      ' Shadows are skipped when nearly transparent (alpha 2 or less) or when the shade size is at
      ' most 1.
      If (fade_alpha > 2 AndAlso s > 1) Then
        ' The top band covers y from -s to 0. It is drawn only when the region's top is above 0
        ' and not so far above that the band is out of view.
        If (bounds.Top < 0.0 And bounds.Top > -(bounds.Height + s)) Then
          'Draw top gradient
          rec = New RectangleF(Xclip, -s, bounds.Width + 10, s)
          ' The gradient runs from transparent at -s to the faded shade at y=0, so the shadow
          ' darkens toward the canvas edge.
          gradient = New Drawing2D.LinearGradientBrush(rec, bShade, aShade, Drawing2D.LinearGradientMode.Vertical)
          gradient.SetSigmaBellShape(0.99F)
          m_canvas.Graphics.FillRectangle(gradient, rec)

          gradient.Dispose()
        End If


        If (bounds.Left < 0.0 And bounds.Left > -(bounds.Width + s)) Then
          'Draw left hand gradient
          rec = New RectangleF(-s, Yclip, s, bounds.Height + 10)
          gradient = New Drawing2D.LinearGradientBrush(rec, bShade, aShade, Drawing2D.LinearGradientMode.Horizontal)
          gradient.SetSigmaBellShape(0.99F)
          m_canvas.Graphics.FillRectangle(gradient, rec)

          gradient.Dispose()
        End If

        ' The corner is an ellipse of radius s centred on the origin, with its path gradient
        ' centred there. Only its top-left quarter is filled, joining the two bands.
        rec = New RectangleF(-s, -s, 2 * s, 2 * s)
        If (RectangleF.Intersect(bounds, rec).IsEmpty = False) Then

          Dim path As New Drawing2D.GraphicsPath
          path.AddEllipse(rec)

          Dim brsh As New Drawing2D.PathGradientBrush(path)
          brsh.CenterColor = aShade
          brsh.CenterPoint = New Point(0, 0)
          brsh.SurroundColors = New Color() {bShade}
          brsh.SetSigmaBellShape(0.99F)

          m_canvas.Graphics.FillRectangle(brsh, New RectangleF(-s, -s, s, s))

          path.Dispose()
          brsh.Dispose()
        End If

      End If
      ' The edge lines are drawn even when the shadow is skipped. They use the same visibility
      ' tests as the bands.
      edge = New Pen(GH_Skin.canvas_edge)
      If (bounds.Top < 0.0 And bounds.Top > -(bounds.Height + s)) Then m_canvas.Graphics.DrawLine(edge, Xclip, 0, Xclip + bounds.Width, 0)
      If (bounds.Left < 0.0 And bounds.Left > -(bounds.Width + s)) Then m_canvas.Graphics.DrawLine(edge, 0, Yclip, 0, Yclip + bounds.Height)

      edge.Dispose()
    End Sub

    ''' <summary>
    ''' Draws vertical and horizontal grid lines across the visible region, faded with zoom like the
    ''' shadow.
    ''' </summary>
    Private Sub DrawCanvasGrid(ByVal viewport As GH_Viewport, ByVal bounds As RectangleF)

      Dim fade_alpha As Integer = Convert.ToInt32(GH_Skin.canvas_grid.A * (GH_Canvas.ZoomFadeLow / 255.0))
      ' An alpha below 2 is invisible, so the grid is skipped.
      If (fade_alpha < 2) Then Return

      Dim grid_col As Color = Color.FromArgb(fade_alpha, GH_Skin.canvas_grid)
      Dim grid_cols As Integer = GH_Skin.canvas_grid_col
      Dim grid_rows As Integer = GH_Skin.canvas_grid_row

      ' A document with an Owner gets a dark blue grid with square cells, using the smaller of the
      ' column and row sizes.
      If (m_canvas.IsDocument AndAlso m_canvas.Document.Owner IsNot Nothing) Then
        grid_col = Color.FromArgb(fade_alpha, 0, 0, 100)
        grid_cols = Math.Min(grid_cols, grid_rows)
        grid_rows = grid_cols
      End If

      Dim grid_pen As New Pen(Color.FromArgb(fade_alpha, grid_col))
      Dim grid_size As Integer = grid_cols
      ' Starts one cell before the rounded left edge, so the first line is at or left of it. A
      ' Left of -130 with 50-unit cells rounds -2.6 to -3, subtracts one to get -4, and begins at
      ' -200.
      Dim grid_start As Integer = Convert.ToInt32(bounds.Left / grid_size) - 1
      Dim grid_yavg As Single = Math.Min(Math.Max(0.0F, bounds.Top), bounds.Bottom)

      ' The upper bound is only nominal; the loop ends through Exit For once a line passes the
      ' right edge.
      For v As Integer = grid_start To Integer.MaxValue
        Dim vx As Integer = grid_size * v
        If (vx > bounds.Right) Then Exit For

        m_canvas.Graphics.DrawLine(grid_pen, vx, bounds.Top, vx, bounds.Bottom)
      Next v

      grid_size = grid_rows
      ' The horizontal lines use the same start rule, based on the top edge and the row size.
      grid_start = Convert.ToInt32(bounds.Top / grid_size) - 1
      Dim grid_xavg As Single = Math.Min(Math.Max(0.0F, bounds.Left), bounds.Right)

      For h As Integer = grid_start To Integer.MaxValue
        Dim hy As Integer = grid_size * h
        If (hy > bounds.Bottom) Then Exit For

        m_canvas.Graphics.DrawLine(grid_pen, bounds.Left, hy, bounds.Right, hy)
      Next h

      grid_pen.Dispose()

    End Sub

#End Region

#Region "draw connection helpers"

    ''' <summary>
    ''' Builds a triangular cap from (0,0) to (0,3). CustomLineCap scales its path by the pen width,
    ''' so on a 3-wide pen the arrow is 9 units long.
    ''' </summary>
    Private Function ArrowLineCap() As CustomLineCap
      Dim scale As Single = 1.0F

      Dim arrowPath As New GraphicsPath
      arrowPath.AddLines(New PointF() {New PointF(0, 0), New PointF(-1.0F * scale, 0), New PointF(0, 3.0F * scale), New PointF(1.0F * scale, 0), New PointF(0, 0)})
      arrowPath.CloseAllFigures()

      Dim cap As New CustomLineCap(Nothing, arrowPath, LineCap.ArrowAnchor)
      cap.SetStrokeCaps(LineCap.Flat, LineCap.Flat)
      arrowPath.Dispose()

      Return cap
    End Function
    ''' <summary>
    ''' Builds a plug-shaped cap at scale 2: a body 4 units wide and 6 long with two pins at x = -1
    ''' and x = 1, each reaching 10 units along the line.
    ''' </summary>
    Private Function PlugLineCap() As CustomLineCap
      Dim scale As Single = 2.0F

      Dim plugPath As New GraphicsPath
      plugPath.AddLines(New PointF() _
                        {New PointF(0, 0), _
                         New PointF(-scale, 0), _
                         New PointF(-scale, 2.0F * scale), _
                         New PointF(-0.5F * scale, 3.0F * scale), _
                         New PointF(-0.5F * scale, 5.0F * scale), _
                         New PointF(-0.5F * scale, 3.0F * scale), _
                         New PointF(0.5F * scale, 3.0F * scale), _
                         New PointF(0.5F * scale, 5.0F * scale), _
                         New PointF(0.5F * scale, 3.0F * scale), _
                         New PointF(scale, 3.0F * scale), _
                         New PointF(scale, 0), _
                         New PointF(0, 0)})
      plugPath.CloseAllFigures()

      Dim cap As New CustomLineCap(Nothing, plugPath, LineCap.ArrowAnchor)
      cap.SetStrokeCaps(LineCap.Flat, LineCap.Flat)
      plugPath.Dispose()

      Return cap
    End Function
#End Region

#Region "connection geometry"

    ''' <summary>
    ''' The horizontal control offset is the larger of half the horizontal gap and three quarters of
    ''' the vertical gap. Source (0,0) to target (100,40) gives r=50 and controls at (50,0) and
    ''' (50,40). Source (0,0) to target (-100,200) gives r=150, so the wire swings out past both
    ''' ends.
    ''' </summary>
    Public Shared Function ConnectionPathBezier(source As PointF, target As PointF) As GH_Util.BezierF
      Dim s As Single = 0.75F * Math.Abs(target.Y - source.Y)
      Dim r As Single = Math.Abs(0.5F * (target.X - source.X))
      r = Math.Max(r, s)

      Dim sc As PointF = New PointF(source.X + r, source.Y)
      Dim tc As PointF = New PointF(target.X - r, target.Y)

      ' The points are returned target-first: P0 is the target and P3 is the source.
      Return New GH_Util.BezierF(target, tc, sc, source)
    End Function
    ''' <summary>
    ''' For a left-facing first end the curve is built with pointB as its source. Otherwise it is
    ''' built from pointA and then reversed.
    ''' </summary>
    Public Shared Function ConnectionPath(pointA As PointF, pointB As PointF, directionA As GH_WireDirection, directionB As GH_WireDirection) As GraphicsPath
      Dim bezier As GH_Util.BezierF
      If directionA = GH_WireDirection.left Then
        bezier = ConnectionPathBezier(pointB, pointA)
      Else
        bezier = ConnectionPathBezier(pointA, pointB)
        bezier = bezier.Reverse()
      End If

      Dim path As New GraphicsPath
      ' The path runs from the Bezier's P3 back to its P0.
      path.AddBezier(bezier.P3, bezier.P2, bezier.P1, bezier.P0)

      Return path
    End Function

#Region "utility"
    ''' <summary>
    ''' Clamps a value into [min, max]. The defaults leave either side unbounded.
    ''' </summary>
    Private Function Clip(ByVal [in] As Integer, Optional ByVal min As Integer = Integer.MinValue, Optional ByVal max As Integer = Integer.MaxValue) As Integer
      Return Math.Min(Math.Max([in], min), max)
    End Function
    Private Function Clip(ByVal [in] As Single, Optional ByVal min As Single = Single.MinValue, Optional ByVal max As Single = Single.MaxValue) As Single
      Return Math.Min(Math.Max([in], min), max)
    End Function
    Private Function ToDegrees(ByVal [in] As Double) As Single
      Return Convert.ToSingle(180.0 * ([in] / Math.PI))
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Culls wires that are too short to see or that lie wholly outside the visible region.
    ''' </summary>
    Public Function ConnectionVisible(ByVal a As PointF, ByVal b As PointF) As Boolean
      ' Ends closer than 2 units on both axes draw nothing.
      If (Math.Abs(a.X - b.X) < 2 AndAlso Math.Abs(a.Y - b.Y) < 2) Then Return False

      Dim wid As Single = Math.Abs(b.X - a.X)
      Dim hei As Single = Math.Abs(b.Y - a.Y)
      ' The larger extent is measured in screen pixels. A 20-unit wire at zoom 0.3 covers 6 px and
      ' is skipped.
      If (Math.Max(wid, hei) * m_canvas.Viewport.Zoom < 8) Then Return False

      Dim vrg As RectangleF = m_canvas.Viewport.VisibleRegion
      If (a.Y < vrg.Top - 10 AndAlso b.Y < vrg.Top - 10) Then Return False
      If (a.Y > vrg.Bottom + 10 AndAlso b.Y > vrg.Bottom + 10) Then Return False


      ' The side margin is a quarter of the vertical extent, which covers the sideways bulge of
      ' ConnectionPathBezier curves. Both ends must lie past the same edge for the wire to be
      ' culled.
      Dim F As Single = 0.25F * Math.Abs(a.Y - b.Y)
      If (a.X < vrg.Left - F AndAlso b.X < vrg.Left - F) Then Return False
      If (a.X > vrg.Right + F AndAlso b.X > vrg.Right + F) Then Return False


      Return True
    End Function
    ''' <summary>
    ''' Draws one wire between two grips. Its shape comes from the directions, and its pen from the
    ''' selection state and wire type.
    ''' </summary>
    Public Sub DrawConnection(pointA As PointF, pointB As PointF, directionA As GH_WireDirection, directionB As GH_WireDirection, selectedA As Boolean, selectedB As Boolean, type As GH_WireType)
      If (ConnectionVisible(pointA, pointB) = False) Then Return

      Dim path As GraphicsPath = ConnectionPath(pointA, pointB, directionA, directionB)
      ' A straight line stands in if no path was produced, and a plain black pen if
      ' GenerateWirePen has no style for the type.
      If (path Is Nothing) Then
        path = New GraphicsPath
        path.AddLine(pointA, pointB)
      End If

      Dim pen As Pen = GenerateWirePen(pointA, pointB, selectedA, selectedB, type)
      If (pen Is Nothing) Then pen = New Pen(Color.Black)

      Try
        m_canvas.Graphics.DrawPath(pen, path)
      Catch ex As Exception
        ' A failed draw is reported with every argument so the wire can be reproduced. Drawing
        ' then goes on and both GDI objects are still disposed.
        Tracing.Assert(New Guid("{72303320-11AD-484e-BE32-8BDAA7377BE0}"), _
               "Connection could not be drawn:" & Environment.NewLine & _
               ex.Message & Environment.NewLine & _
               Environment.NewLine & _
               String.Format("A: ({0}, {1})", pointA.X, pointA.Y) & Environment.NewLine & _
               String.Format("B: ({0}, {1})", pointB.X, pointB.Y) & Environment.NewLine & _
               String.Format("A_Dir: {0}", directionA) & Environment.NewLine & _
               String.Format("B_Dir: {0}", directionB) & Environment.NewLine & _
               String.Format("A_Selected: {0}", selectedA) & Environment.NewLine & _
               String.Format("B_Selected: {0}", selectedB) & Environment.NewLine & _
               String.Format("Type: {0}", type))
      End Try


      path.Dispose()
      pen.Dispose()
    End Sub

    ''' <summary>
    ''' Maps each wire type to a pen. A type without a case returns Nothing, which DrawConnection
    ''' replaces with black.
    ''' </summary>
    Private Function GenerateWirePen(a As PointF, b As PointF, asel As Boolean, bsel As Boolean, wiretype As GH_WireType) As Pen

      Select Case wiretype
        Case GH_WireType.generic : Return GenerateWirePen_Static_Generic(a, b, asel, bsel, False)
        Case GH_WireType.null : Return GenerateWirePen_Static_Generic(a, b, asel, bsel, True)
        Case GH_WireType.faint : Return GenerateWirePen_Static_Faint()
        Case GH_WireType.item : Return GenerateWirePen_Static_Item(a, b, asel, bsel, False)
        Case GH_WireType.list : Return GenerateWirePen_Static_List(a, b, asel, bsel, False)
        Case GH_WireType.tree : Return GenerateWirePen_Static_Tree(a, b, asel, bsel, False)
        Case GH_WireType.dynamic : Return GenerateWirePen_Dynamic(0)
        Case GH_WireType.dynamicAlternative1 : Return GenerateWirePen_Dynamic(1)
        Case GH_WireType.wireless : Return GenerateWirePen_WireLess(a, b, asel, bsel, False)
      End Select

      Return Nothing
    End Function
    ''' <summary>
    ''' Style 1 is crimson; any other value uses the skin's default wire colour.
    ''' </summary>
    Private Function GenerateWirePen_Dynamic(ByVal style As Int32) As Pen
      Dim dynaCol As Color = GH_Skin.wire_default

      Select Case style
        Case 1 : dynaCol = Color.Crimson
      End Select

      Dim dynaPen As New Pen(Color.FromArgb(255, dynaCol), 3)
      Dim arrowCap As CustomLineCap = ArrowLineCap()
      dynaPen.CustomStartCap = arrowCap
      arrowCap.Dispose()
      ' Dash lengths are multiples of the pen width, so on this 3-wide pen the pattern is 6 units
      ' on and 3 off.
      dynaPen.DashPattern = {2.0F, 1.0F}
      dynaPen.LineJoin = LineJoin.Round
      Return dynaPen
    End Function
    Private Function GenerateWirePen_WireLess(ByVal a As PointF, ByVal b As PointF, asel As Boolean, bsel As Boolean, empty As Boolean) As Pen
      Dim fill As Brush = GenerateWirePen_Fill(a, b, asel, bsel, empty)

      Dim gap_pen As Pen = WirePen(fill, 4)
      gap_pen.DashCap = Drawing2D.DashCap.Round
      ' A tenth-width dash with round caps turns into a row of dots, spaced 4 units apart on this
      ' 4-wide pen.
      gap_pen.DashPattern = {0.1F, 1.0F}
      gap_pen.LineJoin = LineJoin.Round

      Return gap_pen
    End Function
    ''' <summary>
    ''' The pen keeps its own copy of the brush, so the fill is disposed here.
    ''' </summary>
    Private Function WirePen(fill As Brush, width As Single) As Pen
      Using fill
        Return New Pen(fill, width)
      End Using
    End Function
    Private Function GenerateWirePen_Static_Generic(A As PointF, B As PointF, A_Selected As Boolean, B_Selected As Boolean, Empty As Boolean) As Pen
      Return WirePen(GenerateWirePen_Fill(A, B, A_Selected, B_Selected, Empty), 3)
    End Function
    ''' <summary>
    ''' The only pen here without a fill brush: a 1.5-wide line at alpha 50, with no selection
    ''' gradient.
    ''' </summary>
    Private Function GenerateWirePen_Static_Faint() As Pen
      Dim alphaPen As New Pen(Color.FromArgb(50, GH_Skin.wire_default), 1.5F)
      alphaPen.LineJoin = LineJoin.Round
      Return alphaPen
    End Function
    Private Function GenerateWirePen_Static_Item(A As PointF, B As PointF, A_Selected As Boolean, B_Selected As Boolean, Empty As Boolean) As Pen
      Return WirePen(GenerateWirePen_Fill(A, B, A_Selected, B_Selected, Empty), 3)
    End Function
    Private Function GenerateWirePen_Static_List(A As PointF, B As PointF, A_Selected As Boolean, B_Selected As Boolean, Empty As Boolean) As Pen
      ' Below a horizontal scale of 0.5 the list pen falls back to the plain item pen.
      If (m_canvas.Graphics.Transform.Elements(0) < 0.5F) Then
        Return GenerateWirePen_Static_Item(A, B, A_Selected, B_Selected, Empty)
      Else
        Dim rndrPen As Pen = WirePen(GenerateWirePen_Fill(A, B, A_Selected, B_Selected, Empty), 5)
        ' The compound bands 0–0.4 and 0.6–1 split the 5-wide stroke into two 2-unit lines with a
        ' 1-unit gap.
        rndrPen.CompoundArray = {0.0F, 0.4F, 0.6F, 1.0F}
        Return rndrPen
      End If
    End Function
    Private Function GenerateWirePen_Static_Tree(A As PointF, B As PointF, A_Selected As Boolean, B_Selected As Boolean, Empty As Boolean) As Pen

      ' Trees use the same zoom fallback as lists.
      If (m_canvas.Graphics.Transform.Elements(0) < 0.5F) Then
        Return GenerateWirePen_Static_Item(A, B, A_Selected, B_Selected, Empty)
      Else
        Dim rndrPen As Pen = WirePen(GenerateWirePen_Fill(A, B, A_Selected, B_Selected, Empty), 5)
        rndrPen.DashCap = Drawing2D.DashCap.Round
        ' This gives bands of 1.75 units around a 1.5-unit gap, dashed at 15 units on and 2.5 off.
        rndrPen.DashPattern = {3.0F, 0.5F}
        rndrPen.CompoundArray = {0.0F, 0.35F, 0.65F, 1.0F}
        Return rndrPen
      End If

    End Function

    ''' <summary>
    ''' If both ends are selected, the brush is the first selection colour. If neither is, it is the
    ''' empty or default colour. If exactly one end is selected, a gradient puts the first selection
    ''' colour at the selected end and col_full at the other.
    ''' </summary>
    Public Function GenerateWirePen_Fill(ByVal a As PointF, ByVal b As PointF, ByVal asel As Boolean, ByVal bsel As Boolean, ByVal empty As Boolean) As Brush
      If ((asel) AndAlso (bsel)) Then
        Return New SolidBrush(GH_Skin.wire_selected_a)
      ElseIf ((Not asel) AndAlso (Not bsel)) Then
        If (empty) Then
          Return New SolidBrush(GH_Skin.wire_empty)
        Else
          Return New SolidBrush(GH_Skin.wire_default)
        End If
      Else
        Dim col_full As Color = GH_Skin.wire_selected_b
        If (empty) Then
          col_full = GH_Skin.wire_empty
        End If

        Dim wdt As Single = Math.Abs(a.X - b.X)
        Dim hei As Single = Math.Abs(a.Y - b.Y)
        ' The gradient rectangle spans both points plus 2 units, so each endpoint lies inside it.
        Dim gbd As RectangleF = RectangleF.FromLTRB(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y))
        gbd.Inflate(2, 2)

        Dim gdn As Drawing2D.LinearGradientBrush
        ' The gradient follows the dominant axis. With a=(0,0) selected and b=(200,50), it is
        ' horizontal with the selection colour on the left.
        If (wdt > hei) Then
          'gradient is mostly horizontal
          If ((asel And a.X < b.X) Or (bsel And b.X < a.X)) Then
            gdn = New Drawing2D.LinearGradientBrush(gbd, GH_Skin.wire_selected_a, col_full, Drawing2D.LinearGradientMode.Horizontal)
          Else
            gdn = New Drawing2D.LinearGradientBrush(gbd, col_full, GH_Skin.wire_selected_a, Drawing2D.LinearGradientMode.Horizontal)
          End If
        Else
          'gradient is mostly vertical
          If ((asel And a.Y < b.Y) Or (bsel And b.Y < a.Y)) Then
            gdn = New Drawing2D.LinearGradientBrush(gbd, GH_Skin.wire_selected_a, col_full, Drawing2D.LinearGradientMode.Vertical)
          Else
            gdn = New Drawing2D.LinearGradientBrush(gbd, col_full, GH_Skin.wire_selected_a, Drawing2D.LinearGradientMode.Vertical)
          End If
        End If

        If (gdn IsNot Nothing) Then
          ' Flip tiling mirrors the gradient beyond its rectangle, so the parts of a curve that
          ' bulge past the endpoints stay shaded.
          gdn.WrapMode = Drawing2D.WrapMode.TileFlipXY
          Return gdn
        Else
          Return New SolidBrush(col_full)
        End If
      End If
    End Function

    ''' <summary>
    ''' Draws a dashed 5-wide path from a box to an anchor. Active links use short dashes (1 to 0.8)
    ''' and inactive ones longer dashes (2.8 to 0.8). The Using blocks dispose both path and pen.
    ''' </summary>
    Friend Sub DrawExpirationConnection(ByVal anchor As PointF, ByVal box As RectangleF, ByVal col As Color, ByVal active As Boolean)
      Dim wire As GraphicsPath = ExpirationWire(anchor, box)
      If (wire Is Nothing) Then Return

      Using wire
        Using pen As New Pen(col, 5)
          pen.EndCap = Drawing2D.LineCap.Round
          pen.DashCap = Drawing2D.DashCap.Round
          pen.StartCap = Drawing2D.LineCap.Round
          If (active) Then
            pen.DashPattern = {1.0F, 0.8F}
          Else
            pen.DashPattern = {2.8F, 0.8F}
          End If
          m_canvas.Graphics.DrawPath(pen, wire)
        End Using
      End Using
    End Sub
    ''' <summary>
    ''' Returns Nothing when the anchor is inside the box, so no wire is drawn.
    ''' </summary>
    Private Shared Function ExpirationWire(ByVal anchor As PointF, ByVal box As RectangleF) As GraphicsPath
      If (box.Contains(anchor)) Then Return Nothing

      Dim start As New PointF(0.5F * (box.Left + box.Right), box.Top)
      ' When the box top is within 1 unit of the anchor's height, a straight line from the top
      ' centre is enough.
      If (Math.Abs(box.Y - anchor.Y) < 1) Then
        Dim path As New GraphicsPath()
        path.AddLine(start, anchor)
        Return path
      End If

      ' The route rises 20 units from the top centre. If the anchor is higher than 40 units above
      ' the box, the route keeps going straight up. Otherwise it detours 20 units left of the box
      ' and then comes back to the anchor from 20 units below it.
      Dim max_y As Single = start.Y - 40
      Dim loop_x As Single = (If(max_y < anchor.Y, box.Left - 20, start.X))
      ' Distinct removes the point that repeats when loop_x equals start.X. The corners are then
      ' rounded with a 20-unit fillet.
      Return GH_GDI_Util.FilletPolyline(({start, New PointF(start.X, start.Y - 20), New PointF(loop_x, start.Y - 20),
                                        New PointF(loop_x, anchor.Y + 20), New PointF(anchor.X, anchor.Y + 20),
                                        anchor}).Distinct().ToArray(), 20)
    End Function


  End Class


End Namespace
