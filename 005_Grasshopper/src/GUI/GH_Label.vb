' Draws a label made of an optional square icon and one line of text. All drawing happens in
' OnPaintBackground, and OnPaint is left empty. The icon is placed first according to ImageAlign.
' A left or right icon also narrows the rectangle the text is drawn into. The property setters
' only store their values, so a new look shows up at the next repaint, for example after a resize,
' since ResizeRedraw is set.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.GUI
  Public Class GH_Label
    Inherits GH_DoubleBufferedPanel

#Region " Constructor "
    Public Sub New()
      ' Opaque is off so the background pass runs, and ResizeRedraw repaints the whole control on
      ' resize, which matters because the icon size and position depend on the client size.
      SetStyle(ControlStyles.AllPaintingInWmPaint, True)
      SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
      SetStyle(ControlStyles.Opaque, False)
      SetStyle(ControlStyles.ResizeRedraw, True)

      TextAlign = ContentAlignment.MiddleCenter
      ImageAlign = ContentAlignment.MiddleLeft
    End Sub
#End Region

    ''' <summary>
    ''' May hold Nothing; the getter below hides that from callers.
    ''' </summary>
    Private _Text As String
    Public Overrides Property Text As String
      Get
        ' Like every control's Text, never Nothing: the window caption is read from it.
        Return If(_Text, String.Empty)
      End Get
      Set
        _Text = Value
      End Set
    End Property

    Private _TextAlign As ContentAlignment
    Public Property TextAlign As ContentAlignment
      Get
        Return _TextAlign
      End Get
      Set
        _TextAlign = Value
      End Set
    End Property

    Private _Image As Image
    Public Property Image As Image
      Get
        Return _Image
      End Get
      Set
        _Image = Value
      End Set
    End Property

    Private _ImageAlign As ContentAlignment
    Public Property ImageAlign As ContentAlignment
      Get
        Return _ImageAlign
      End Get
      Set
        _ImageAlign = Value
      End Set
    End Property

    ''' <summary>
    ''' In the designer the control is only filled pink, with no icon or text.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
      If (DesignMode) Then
        e.Graphics.Clear(Color.HotPink)
      Else
        MyBase.OnPaintBackground(e)
        ' A fully transparent BackColor skips the clear and leaves what the base call painted.
        If (BackColor.A > 0) Then
          e.Graphics.Clear(BackColor)
        End If

        ' After the icon is placed, this rectangle is the area left for the text.
        Dim bounds As RectangleF = ClientRectangle
        If (Image IsNot Nothing) Then
          ' Render image
          Dim imageBounds As New RectangleF(bounds.X, bounds.Y, Math.Min(bounds.Width, bounds.Height), Math.Min(bounds.Width, bounds.Height))
          ' The icon square has a side equal to the shorter client edge, e.g. a 120x24 label gives
          ' a 24x24 square; the first Select sets its row, the second its column.
          Select Case (ImageAlign)
            Case ContentAlignment.BottomCenter, ContentAlignment.BottomLeft, ContentAlignment.BottomRight
              imageBounds.Y = bounds.Bottom - imageBounds.Height
            Case ContentAlignment.TopCenter, ContentAlignment.TopLeft, ContentAlignment.TopRight
              imageBounds.Y = bounds.Y
            Case ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight
              ' For a 20x50 client the side is 20, so Y = 0 + 25 - 10 = 15.
              imageBounds.Y = Convert.ToInt32(bounds.Y + 0.5F * bounds.Height - 0.5F * imageBounds.Height)
          End Select
          Select Case (ImageAlign)
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
              imageBounds.X = bounds.X
              ' The text starts at the icon's right edge; in the 120x24 case text gets X = 24 and
              ' width 96.
              bounds.X = imageBounds.Right
              bounds.Width -= imageBounds.Width
            Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
              imageBounds.X = bounds.Right - imageBounds.Width
              ' X stays put and only the width shrinks, so the text stops at the icon's left edge.
              bounds.Width -= imageBounds.Width
            Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
              ' A centered icon leaves the text bounds unchanged, so text and icon can overlap.
              imageBounds.X = Convert.ToInt32(bounds.X + 0.5F * bounds.Width - 0.5F * imageBounds.Width)
          End Select
          ' An icon much smaller than its square gets a 4 px margin on each side, e.g. a 48 px
          ' square with a 24 px image (48 > 36) draws at 40x40.
          If imageBounds.Width > Image.Width * 1.5 Then imageBounds.Inflate(-4, -4)
          GH_GraphicsUtil.RenderIcon(e.Graphics, imageBounds, Image)
        End If

        ' Text that is empty or only whitespace draws nothing.
        If (Not String.IsNullOrWhiteSpace(Text)) Then
          ' Render text
          Dim text_brush As New SolidBrush(ForeColor)
          e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
          ' Only the column of TextAlign matters: Top, Middle and Bottom in the same column pick
          ' the same format.
          Select Case (TextAlign)
            Case ContentAlignment.BottomLeft, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft
              e.Graphics.DrawString(Text, Font, text_brush, bounds, GH_TextRenderingConstants.NearCenter)
            Case ContentAlignment.BottomCenter, ContentAlignment.MiddleCenter, ContentAlignment.TopCenter
              e.Graphics.DrawString(Text, Font, text_brush, bounds, GH_TextRenderingConstants.CenterCenter)
            Case ContentAlignment.BottomRight, ContentAlignment.MiddleRight, ContentAlignment.TopRight
              e.Graphics.DrawString(Text, Font, text_brush, bounds, GH_TextRenderingConstants.FarCenter)
          End Select
          text_brush.Dispose()
        End If

      End If
    End Sub

    ''' <summary>
    ''' Being empty and without a MyBase call, this override means handlers attached to Paint are
    ''' never raised.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)

    End Sub

  End Class
End Namespace
