Namespace Grasshopper.GUI
Public NotInheritable Class EH_Banner
  Inherits System.Windows.Forms.Form

#Region " Instance Fields "
  ''' <summary>
  ''' Read only once, in the load handler, so changing AutoHide after the form has loaded neither
  ''' starts nor stops the timer.
  ''' </summary>
  Protected m_AutoHide As Boolean = True
  ''' <summary>
  ''' Counts timer ticks since the timer was enabled, and is reset to 0 when the timer hides the
  ''' banner.
  ''' </summary>
  Protected m_Ticks As Integer = 0
#End Region

#Region "constructors"
  Public Sub New()
    ' This call is required by the Windows Form Designer.
    Me.InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
  End Sub

#End Region

#Region " Form Drawing Code "
  Private Sub ExplicitBanner_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    Dim G As Drawing.Graphics
    ' This resource bitmap is disposed at the end of the handler. Only the composed copy IMG
    ' survives, as BackgroundImage, so IMG must stay undisposed.
    Dim IMG_BG As Drawing.Bitmap = My.Resources.GrasshopperBannerImage_Palette
    Dim IMG As Drawing.Bitmap = New Drawing.Bitmap(IMG_BG.Width, IMG_BG.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)
    G = Drawing.Graphics.FromImage(IMG)
    G.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
    G.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
    G.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
    Me.DrawBackground(G, IMG_BG)
    Me.DrawTitleText(G)
    Me.DrawVersionText(G)
    Me.DrawCopyrightText(G)
    Me.BackgroundImage = IMG
    Me.Width = IMG_BG.Width
    Me.Height = IMG_BG.Height
    G.Dispose()
    IMG_BG.Dispose()
    If (m_AutoHide) Then tmrHide.Enabled = True
  End Sub

  Private Sub DrawBackground(ByVal G As Drawing.Graphics, ByVal img_bg As Drawing.Bitmap)
    G.DrawImage(img_bg, 0, 0, img_bg.Width, img_bg.Height)
  End Sub

  Private Sub DrawTitleText(ByVal g As Drawing.Graphics)
    ' The title is rendered into its own bitmap, 10 pixels larger than the measured text, so it
    ' can be blurred without touching the background.
    Dim sf As New Drawing.StringFormat(Drawing.StringFormatFlags.NoWrap Or Drawing.StringFormatFlags.NoClip)
    sf.LineAlignment = Drawing.StringAlignment.Center
    sf.Alignment = Drawing.StringAlignment.Center
    sf.Trimming = Drawing.StringTrimming.None
    Dim font As New Drawing.Font(Me.Font.FontFamily, 40, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Pixel)
    Dim extent As Drawing.SizeF = g.MeasureString("Grasshopper", font)
    Dim rc As New Drawing.Rectangle(0, 0, CInt(extent.Width + 10), CInt(extent.Height + 10))
    Dim bmp_text As New Drawing.Bitmap(rc.Width, rc.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)
    Dim gx As Drawing.Graphics = Drawing.Graphics.FromImage(bmp_text)
    gx.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
    gx.Clear(Drawing.Color.FromArgb(1, 255, 255, 255))
    gx.DrawString("Grasshopper", font, Drawing.Brushes.White, rc, sf)
    ' The first white pass is blurred through EH_MemoryBitmap with argument 7. A second pass at
    ' alpha 200 is then drawn sharp on top, giving the title a soft halo.
    Dim bmp As Kernel.EH_MemoryBitmap = New Kernel.EH_MemoryBitmap(bmp_text)
    bmp.Blur(7)
    bmp.ReleaseMemory()
    Dim b As Drawing.Brush = New Drawing.SolidBrush(Drawing.Color.FromArgb(200, Drawing.Color.White))
    gx.DrawString("Grasshopper", font, b, rc, sf)
    b.Dispose()
    gx.Dispose()
    font.Dispose()
    sf.Dispose()

    ' Placed at the top edge, right-aligned with a 10-pixel gap from the client area's right side.
    g.DrawImage(bmp_text, Me.ClientRectangle.Right - (bmp_text.Width + 10), 0, bmp_text.Width, bmp_text.Height)
    bmp_text.Dispose()
  End Sub

  Private Sub DrawVersionText(ByVal g As Drawing.Graphics)
    Dim sf As New Drawing.StringFormat(Drawing.StringFormatFlags.NoWrap Or Drawing.StringFormatFlags.NoClip)
    sf.LineAlignment = Drawing.StringAlignment.Center
    ' Both lines are right-aligned and the two-line block is centred vertically, 5 pixels in from
    ' the edges after the Inflate.
    sf.Alignment = Drawing.StringAlignment.Far
    sf.Trimming = Drawing.StringTrimming.None
    Dim txt As String = String.Empty
    txt &= String.Format("Plugin version {0}", Plugin.EH_GrasshopperPlugin.CurrentVersion.ToString)
    txt &= ASSERT_Util.lf
    txt &= String.Format("Work in Progress")
    Dim b As Drawing.Brush = New Drawing.SolidBrush(Drawing.Color.FromArgb(150, Drawing.Color.Black))
    Dim font As New Drawing.Font(Me.Font.FontFamily, 12, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
    Dim rc As Rectangle = Me.ClientRectangle
    rc.Inflate(-5, -5)
    g.DrawString(txt, font, b, rc, sf)
    b.Dispose()
    font.Dispose()
    sf.Dispose()
  End Sub

  Private Sub DrawCopyrightText(ByVal g As Drawing.Graphics)
    Dim sf As New Drawing.StringFormat(Drawing.StringFormatFlags.NoWrap Or Drawing.StringFormatFlags.NoClip)
    ' Far on both axes puts the line in the bottom-right corner of the inset client rectangle.
    sf.LineAlignment = Drawing.StringAlignment.Far
    sf.Alignment = Drawing.StringAlignment.Far
    sf.Trimming = Drawing.StringTrimming.None
    Dim b As Drawing.Brush = New Drawing.SolidBrush(Drawing.Color.FromArgb(150, Drawing.Color.Black))
    Dim font As New Drawing.Font(Me.Font.FontFamily, 12, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
    Dim rc As Rectangle = Me.ClientRectangle
    rc.Inflate(-5, -5)
    g.DrawString("Copyright ©  2009 Example Software Ltd", font, b, rc, sf)
    b.Dispose()
    font.Dispose()
    sf.Dispose()
  End Sub
#End Region

  Private Sub EH_Banner_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    If e.KeyCode = Windows.Forms.Keys.Escape Then
      Me.HideBanner()
    End If
  End Sub

  Public Property AutoHide() As Boolean
    Get
      Return m_AutoHide
    End Get
    Set(ByVal value As Boolean)
      m_AutoHide = value
    End Set
  End Property
  ''' <summary>
  ''' Escape, a click and the timer all end here. The timer is disabled first so no further tick
  ''' re-enters this method while the form is closed and disposed.
  ''' </summary>
  Public Sub HideBanner()
    Me.tmrHide.Enabled = False
    Me.Hide()
    Me.Close()
    Me.Dispose()
  End Sub

  Private Sub ExplicitBanner_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
    Me.HideBanner()
  End Sub

  Private Sub tmrHide_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrHide.Tick
    m_Ticks += 1
    ' The test is greater than 10, so the banner hides on the eleventh tick.
    If (m_Ticks > 10) Then
      Me.tmrHide.Enabled = False
      m_Ticks = 0
      Me.HideBanner()
    End If
  End Sub
End Class
End Namespace
