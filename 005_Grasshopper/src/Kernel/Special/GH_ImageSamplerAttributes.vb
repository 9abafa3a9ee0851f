Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Shows the image sampler as a black frame (red when the image is missing or in error) around
  ''' its display image, drawn over a checker pattern so transparency shows. The box takes the size
  ''' of the display image plus a 6 unit border, never smaller than 60 by 60.
  ''' </summary>
  Public Class GH_ImageSamplerAttributes
    Inherits GH_Attributes(Of GH_ImageSampler)

    ''' <summary>
    ''' Loaded once and shared by every instance, so the checker tile is not decoded on every
    ''' paint.
    ''' </summary>
    Private Shared ReadOnly m_checkerTile As Bitmap = My.Resources.Res_GUI.Alpha_Background_20x20

    Public Sub New(ByVal owner As GH_ImageSampler)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property PathName As String
      Get
        Return "ImageSampler"
      End Get
    End Property

    Protected Overrides Sub Layout()
      ' This 150 by 150 size is used when there is no display image.
      Dim size As New Size(150, 150)
      Dim bmp As Bitmap = Owner.DisplayImage
      ' Adding 12 gives the 6 unit border on each side. For example, a 40 by 100 image gives 52 by
      ' 112, and the Max below raises this to 60 by 112.
      If bmp IsNot Nothing Then size = New Size(bmp.Width + 12, bmp.Height + 12)
      ' The pivot is rounded to a whole point, so the box starts on whole canvas units.
      Dim box As New RectangleF(GH_Convert.ToPoint(Pivot), New SizeF(Math.Max(60, size.Width), Math.Max(60, size.Height)))
      Bounds = box
      ' ContentBox is the bounds shrunk by 6 on every side. The checker, the image and the inner
      ' outline are drawn there.
      box.Inflate(-6, -6)
      ContentBox = box
    End Sub

    Public Overrides Property ContentBox As RectangleF

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Only a left double click opens the settings; other buttons go to the base handling.
      If e.Button = MouseButtons.Left Then
        Owner.DisplaySettings()
        Return GH_ObjectResponse.Handled
      End If
      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          ' Incoming wires are drawn only when the sampler has sources.
          If Owner.SourceCount > 0 Then RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)

        Case GH_CanvasChannel.Objects
          Dim palette As GH_Palette = GH_Palette.Black
          ' The red palette shows both a runtime error and a missing image. A missing image also
          ' gets the error icon drawn below.
          If Owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error OrElse Owner.Image Is Nothing Then palette = GH_Palette.Error
          Using capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, palette, 5, 30)
            capsule.AddInputGrip(InputGrip.Y)
            capsule.AddOutputGrip(OutputGrip.Y)
            capsule.Render(graphics, Selected, Owner.Locked, False)
          End Using

          Dim box As Rectangle = GH_Convert.ToRectangle(ContentBox)
          Using checker As New TextureBrush(m_checkerTile, WrapMode.Tile)
            ' Moving the brush origin to the box centre keeps the checker fixed relative to the
            ' box when it moves. Scaling by ZoomInverse keeps each tile the same size on screen at
            ' any zoom.
            checker.TranslateTransform(0.5F * (box.Left + box.Right), 0.5F * (box.Top + box.Bottom))
            checker.ScaleTransform(canvas.Viewport.ZoomInverse, canvas.Viewport.ZoomInverse)
            graphics.FillRectangle(checker, box)
          End Using

          ' The current clip is saved so that the image and the shadow stay inside the box. It is
          ' restored before the outer line is drawn.
          Dim clip As Region = graphics.Clip
          graphics.SetClip(box)
          Dim bmp As Bitmap = Owner.DisplayImage
          If Owner.Image Is Nothing OrElse bmp Is Nothing Then
            GH_GraphicsUtil.RenderUnscaledIcon(graphics, My.Resources.Error_24x24, (box.Left + box.Right) \ 2, (box.Top + box.Bottom) \ 2)
          Else
            Dim target As RectangleF = box
            ' The target grows by one unit, and the source rectangle is shifted by half a pixel.
            ' Together they stretch the image so its edge pixels reach the box edges.
            target.Inflate(1, 1)
            Dim mode As InterpolationMode = graphics.InterpolationMode
            ' The caller's interpolation mode is saved and restored around DrawImage. When
            ' SamplerInterpolate is off, nearest neighbour shows each pixel as a sharp block.
            graphics.InterpolationMode = If(Owner.SamplerInterpolate, InterpolationMode.HighQualityBicubic, InterpolationMode.NearestNeighbor)
            graphics.DrawImage(bmp, target, New RectangleF(-0.5F, -0.5F, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
            graphics.InterpolationMode = mode
          End If
          ' The shadow is drawn while the clip is still set, so it only darkens the inside of the
          ' box.
          GH_GraphicsUtil.ShadowRectangle(graphics, box, 15, 50)
          graphics.Clip = clip
          ' The outline is drawn after the clip is restored, so the whole line is visible.
          graphics.DrawRectangle(Pens.Black, box)
      End Select
    End Sub
  End Class
End Namespace
