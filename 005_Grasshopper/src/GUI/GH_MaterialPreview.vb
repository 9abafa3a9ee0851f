' Builds a preview image of a colour by stacking fixed 100x100 bitmap resources onto a background
' resource. The colour's alpha decides which layers are drawn and scales the transparency of the
' shadow and shading layers, and its RGB tints the shading layer. Image returns the full-size
' result with an optional selection outline. Thumbnail returns it without the outline, resized to
' a clamped square size.
Imports System.Drawing

Namespace Grasshopper.GUI
''' <summary>
''' Represents a GH_Material preview class.
''' </summary>
Public Class GH_MaterialPreview

#Region "Material Properties"
  ''' <summary>
  ''' Default colour used until Colour is set; its alpha and RGB drive the layer filters in
  ''' ComputePreview.
  ''' </summary>
  Private m_colour As Color = Color.Pink
  Public Property Colour() As Color
    Get
      Return m_colour
    End Get
    Set(ByVal value As Color)
      m_colour = value
    End Set
  End Property
  ''' <summary>
  ''' Read only by ComputePreview, and only when it is called with includeSelection True, which
  ''' happens from Image.
  ''' </summary>
  Private m_selected As Boolean = False
  Public Property Selected() As Boolean
    Get
      Return m_selected
    End Get
    Set(ByVal value As Boolean)
      m_selected = value
    End Set
  End Property
#End Region

#Region "Preview Composition"
  ''' <summary>
  ''' Gets a 100x100 display preview of the material.
  ''' </summary>
  Public Function Image() As System.Drawing.Bitmap
    Return ComputePreview(True)
  End Function
  ''' <summary>
  ''' Gets a square thumbnail preview of the material with default color profile.
  ''' </summary>
  ''' <param name="size">Size of the thumbnail in pixels, can range between 16 and 100.</param>
  ''' <returns>A size x size pixel GDI+ Bitmap object.</returns>
  Public Function Thumbnail(ByVal size As Integer) As Bitmap
    ' Clamped to 16..100, so 8 becomes 16 and 200 becomes 100.
    size = Math.Min(size, 100)
    size = Math.Max(size, 16)

    Dim preview As Bitmap = ComputePreview(False)
    ' When the preview already has the requested size, such as 100 with a 100x100 background, it
    ' is returned without resampling; otherwise it is scaled into a new 24-bit RGB bitmap with
    ' bicubic interpolation and then disposed.
    If preview.Width = size AndAlso preview.Height = size Then
      Return preview
    End If

    Dim thumb As Bitmap = New Bitmap(size, size, Imaging.PixelFormat.Format24bppRgb)
    Dim grph As Graphics = Graphics.FromImage(thumb)
    grph.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
    grph.DrawImage(preview, 0, 0, size, size)
    grph.Flush()
    grph.Dispose()

    preview.Dispose()

    Return thumb
  End Function
  Private Function ComputePreview(ByVal includeSelection As Boolean) As Bitmap
    Dim bmp As Bitmap = My.Resources.Res_MaterialEditor.BackGround_100x100
    Dim grph As Graphics = Graphics.FromImage(bmp)
    ' Alpha picks the layers, drawn bottom to top: ground shadow, back edges, shading, self
    ' shadow, highlight, front edges. Alpha 0 leaves only back edges, highlight and front edges;
    ' alpha 255 skips only the back edges; any value between draws all six.
    Dim alpha As Byte = m_colour.A
    Dim w As Integer = bmp.Width
    Dim h As Integer = bmp.Height

    'Paint Shadowing
    If (alpha > 0) Then DrawLayer(grph, GroundShadow(), w, h)
    If (alpha < 255) Then DrawLayer(grph, EdgesBack(), w, h)
    If (alpha > 0) Then DrawLayer(grph, SphereShading(), w, h)
    If (alpha > 0) Then DrawLayer(grph, SelfShadow(), w, h)
    DrawLayer(grph, HighLight(), w, h)
    DrawLayer(grph, EdgesFront(), w, h)

    'Paint selection marquee
    If (includeSelection And m_selected) Then
      ' The 7-pixel pen straddles the rectangle's edges, and the rectangle is shrunk by 3 pixels
      ' so the right and bottom strokes reach the bitmap's edge.
      Dim outline As Pen = New Pen(SystemColors.Highlight, 7)
      grph.DrawRectangle(outline, 0, 0, w - 3, h - 3)
      outline.Dispose()
    End If

    grph.Flush()
    grph.Dispose()
    Return bmp
  End Function
  ''' <summary>
  ''' Stretches the layer over the whole w by h target and then disposes it, so any bitmap passed in
  ''' must not be used afterwards.
  ''' </summary>
  Private Sub DrawLayer(ByVal grph As Graphics, ByVal layer As Bitmap, ByVal w As Integer, ByVal h As Integer)
    grph.DrawImage(layer, 0, 0, w, h)
    layer.Dispose()
  End Sub
  Private Function HighLight() As Bitmap
    Return My.Resources.Res_MaterialEditor.Highlight_100x100
  End Function
  Private Function EdgesBack() As Bitmap
    Return My.Resources.Res_MaterialEditor.BackEdges_100x100
  End Function
  Private Function EdgesFront() As Bitmap
    Return My.Resources.Res_MaterialEditor.FrontEdges_100x100
  End Function
  Private Function SelfShadow() As Bitmap
    ' The resource bitmap is wrapped in GH_MemoryBitmap and its alpha channel is multiplied by the
    ' colour's alpha over 255 (A = 51 gives 0.2), and the wrapper is released before the bitmap is
    ' returned.
    Dim bmp As Bitmap = My.Resources.Res_MaterialEditor.SelfShadow_100x100
    Dim mem As Kernel.GH_MemoryBitmap = New Kernel.GH_MemoryBitmap(bmp)
    mem.Filter_Multiply(Kernel.GH_BitmapChannel.A, CDbl(m_colour.A) / 255.0)
    mem.Release(True)
    Return bmp
  End Function
  Private Function GroundShadow() As Bitmap
    ' Same alpha scaling as SelfShadow, applied to the ground shadow resource.
    Dim bmp As Bitmap = My.Resources.Res_MaterialEditor.GroundShadow_100x100
    Dim mem As Kernel.GH_MemoryBitmap = New Kernel.GH_MemoryBitmap(bmp)
    mem.Filter_Multiply(Kernel.GH_BitmapChannel.A, CDbl(m_colour.A) / 255.0)
    mem.Release(True)
    Return bmp
  End Function
  Private Function SphereShading() As Bitmap
    Dim bmp As Bitmap = My.Resources.Res_MaterialEditor.SphereShading_100x100
    Dim mem As Kernel.GH_MemoryBitmap = New Kernel.GH_MemoryBitmap(bmp)
    mem.Filter_Multiply(Kernel.GH_BitmapChannel.A, CDbl(m_colour.A) / 255.0)
    ' The RGB channels are multiplied as well, tinting the layer: colour (255, 0, 0) keeps red and
    ' zeroes green and blue.
    mem.Filter_Multiply(Kernel.GH_BitmapChannel.R, CDbl(m_colour.R) / 255.0)
    mem.Filter_Multiply(Kernel.GH_BitmapChannel.G, CDbl(m_colour.G) / 255.0)
    mem.Filter_Multiply(Kernel.GH_BitmapChannel.B, CDbl(m_colour.B) / 255.0)
    mem.Release(True)
    Return bmp
  End Function
#End Region

End Class
End Namespace
