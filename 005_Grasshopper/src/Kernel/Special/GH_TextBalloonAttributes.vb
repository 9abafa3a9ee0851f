Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Draws a text balloon as a rounded box around its text, with a pointer to the object it is
  ''' anchored to (if any). The pivot is the top-left corner of the box.
  ''' </summary>
  Public Class GH_TextBalloonAttributes
    Inherits GH_Attributes(Of GH_TextBalloon)

    ''' <summary>
    ''' This gap is applied on all four sides in Layout and as the text offset in Render; the two
    ''' must agree or the text would sit off-centre in its box.
    ''' </summary>
    Private Const Padding As Single = 5.0F

    Public Sub New(ByVal owner As GH_TextBalloon)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overrides Sub Layout()
      Dim text As String = If(Owner.BalloonText, String.Empty)
      ' Empty text is measured as a single space, so an empty balloon keeps the height of one text
      ' line. For example, text measuring 80 by 15 gives a box of 90 by 25.
      Dim size As SizeF = GH_FontServer.MeasureString(If(text.Length = 0, " ", text), Owner.BalloonFont)
      ' The box is converted to an integer rectangle through GH_Convert.ToRectangle.
      Bounds = GH_Convert.ToRectangle(New RectangleF(Pivot, New SizeF(size.Width + 2 * Padding, size.Height + 2 * Padding)))
    End Sub

    ''' <summary>The object the balloon points at, or Nothing.</summary>
    Private Function AnchorObject() As IGH_DocumentObject
      ' Guid.Empty means the balloon is not anchored to anything.
      If Owner.BalloonAnchor = Guid.Empty Then Return Nothing
      Dim doc As GH_Document = Owner.OnPingDocument()
      ' A balloon outside any document cannot look up its anchor, so no pointer is drawn.
      If doc Is Nothing Then Return Nothing
      Return doc.FindObject(Owner.BalloonAnchor, False)
    End Function

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          ' The anchor is looked up again on every wire render. If it has been removed or has no
          ' attributes, nothing is drawn.
          Dim anchor As IGH_DocumentObject = AnchorObject()
          If anchor Is Nothing OrElse anchor.Attributes Is Nothing Then Return
          Dim centre As New PointF(Bounds.X + 0.5F * Bounds.Width, Bounds.Y + 0.5F * Bounds.Height)
          ' The target is the point on the anchor's bounds closest to the balloon centre. The
          ' start is then the point on the balloon's own bounds closest to that target, so the
          ' line only spans the gap between the two boxes.
          Dim target As PointF = GH_GraphicsUtil.BoxClosestPoint(centre, anchor.Attributes.Bounds)
          Dim start As PointF = GH_GraphicsUtil.BoxClosestPoint(target, Bounds)
          Using pen As New Pen(Color.FromArgb(150, Color.Black), 1.0F)
            pen.DashStyle = DashStyle.Dot
            graphics.DrawLine(pen, start, target)
          End Using
          ' This draws a 4-unit dot centred on the target point.
          graphics.FillEllipse(Brushes.Black, target.X - 2.0F, target.Y - 2.0F, 4.0F, 4.0F)

        Case GH_CanvasChannel.Objects
          ' The white palette is fetched with the selection state, so a selected balloon gets the
          ' palette's selected fill, edge and text colours.
          Dim style As GH_PaletteStyle = GH_Skin.GetPalette(GH_Palette.White, Selected)
          Using path As GraphicsPath = GH_CapsuleRenderEngine.CreateRoundedRectangle(Bounds, 4.0F),
                fill As New SolidBrush(style.Fill), edge As New Pen(style.Edge), text As New SolidBrush(style.Text)
            graphics.FillPath(fill, path)
            graphics.DrawPath(edge, path)
            ' The text is offset by Padding from the top-left, matching the extra size added in
            ' Layout.
            graphics.DrawString(Owner.BalloonText, Owner.BalloonFont, text, Bounds.X + Padding, Bounds.Y + Padding)
          End Using
      End Select
    End Sub
  End Class
End Namespace
