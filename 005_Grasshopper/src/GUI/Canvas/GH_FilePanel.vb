' Represents one recent-file panel on the canvas: it holds a file path, a date and a thumbnail,
' and animates both its position and how far its image has slid in over its text. NewPanel builds
' the panel and an asynchronous file watcher whose callback, TargetFileChanged, replaces the
' thumbnail and validity flag. It also calls that callback once itself, so a thumbnail exists
' before the first render. RenderPanel draws into rectangles derived from Location and the image
' tween, which MouseEnter and MouseLeave drive. Dispose releases the thumbnail and the watcher.
Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
Public Class GH_FilePanel

#Region " Members "

  Private _Color As Color
  Private _Hover As Boolean
  Private _TargetDate As DateTime
  Private _TargetFile As String
  Private _TargetThumbnail As Bitmap

  ''' <summary>
  ''' Source of file existence and thumbnail data, and the caller of TargetFileChanged.
  ''' </summary>
  Private m_watcher As GH_AsynchFileData
  ''' <summary>
  ''' False only when the watcher reports the file as missing; the panel then draws dark red with
  ''' "Missing!" instead of the image.
  ''' </summary>
  Private m_valid As Boolean

  ''' <summary>
  ''' Runs from 0, where the text fills the client area, to 1, where the image has replaced it.
  ''' </summary>
  Private ReadOnly m_imageTween As GH_Animator(Of Single)
  Private ReadOnly m_locationTween As GH_Animator(Of Point)

  ''' <summary>
  ''' Cached trimmed name, so TrimString's repeated text measuring runs only once.
  ''' </summary>
  Private _displayFileName As String

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Private so that NewPanel is the way to build a panel; both tweens start at rest on zero
  ''' values.
  ''' </summary>
  Private Sub New()
    m_imageTween = GH_Animator.SingleAnimator(0, 0)
    m_locationTween = GH_Animator.PointAnimator(Point.Empty, Point.Empty)

    Me.Hover = False

    Me.m_imageTween.Interpolation = GH_Interpolation.EaseInAndOut
    Me.m_locationTween.Interpolation = GH_Interpolation.EaseInAndOut
  End Sub

  Public Sub Dispose()
    If (Me.TargetThumbnail IsNot Nothing) Then
      Me.TargetThumbnail.Dispose()
      Me.TargetThumbnail = Nothing
    End If
    If (Me.m_watcher IsNot Nothing) Then
      Me.m_watcher.Dispose()
      Me.m_watcher = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Returns Nothing if any step throws, so callers must check the result.
  ''' </summary>
  Public Shared Function NewPanel(targetFile As String, targetDate As DateTime) As GH_FilePanel

    Try
      Dim ret As New GH_FilePanel

      ret.TargetFile = targetFile
      ret.TargetDate = targetDate

      ret.m_watcher = New GH_AsynchFileData(targetFile, True, True, AddressOf ret.TargetFileChanged)
      ret.m_watcher.UpdateProperties()
      ' The watcher callback may not have fired yet, so this direct call makes sure a thumbnail
      ' exists right away.
      ret.TargetFileChanged(ret.m_watcher)

      Return ret
    Catch ex As Exception
      Return Nothing
    End Try

  End Function

#End Region

#Region " Properties "

  Public Property Color As Color
    Get
      Return _Color
    End Get
    Set(ByVal value As Color)
      _Color = value
    End Set
  End Property
  Public Property Hover As Boolean
    Get
      Return _Hover
    End Get
    Set(ByVal value As Boolean)
      _Hover = value
    End Set
  End Property
  Public Property TargetDate As DateTime
    Get
      Return _TargetDate
    End Get
    Set(value As DateTime)
      _TargetDate = value
    End Set
  End Property
  Public Property TargetFile As String
    Get
      Return _TargetFile
    End Get
    Set(ByVal value As String)
      _TargetFile = value
    End Set
  End Property
  Public Property TargetThumbnail As Bitmap
    Get
      Return _TargetThumbnail
    End Get
    Set(ByVal value As Bitmap)
      _TargetThumbnail = value
    End Set
  End Property

#End Region

#Region " Utility "

  ''' <summary>
  ''' Cuts characters out of the middle until the name fits the client width, taking them
  ''' alternately from the end of the left half and the start of the right half. Example: "abcdefgh"
  ''' gives mid 4, left "abcd" and right "fgh" (the 'e' is dropped). The loop then tries "abcd…fgh",
  ''' then "abc…fgh", then "abc…gh".
  ''' </summary>
  Private Shared Function TrimString(text As String) As String

    Dim Font As Font = GH_FontServer.Large
    Dim maxx As Integer = PanelWidth - 2 * PanelPadding
    If GH_FontServer.MeasureString(text, Font).Width <= maxx Then Return text

    Dim mid As Integer = text.Length \ 2
    Dim left As String = text.Substring(0, mid)
    Dim right As String = text.Substring(mid + 1)
    Dim removeL As Boolean = True

    Do
      text = left & ChrW(8230) & right
      ' Gives up once the text is under 5 characters, even if it still does not fit.
      If text.Length < 5 Then Return text
      If GH_FontServer.MeasureString(text, Font).Width <= maxx Then Return text

      If removeL Then
        left = left.Substring(0, left.Length - 1)
      Else
        right = right.Substring(1)
      End If

      removeL = Not removeL
    Loop

  End Function

  Public Sub TargetFileChanged(watcher As GH_AsynchFileData)

    ' The old thumbnail is disposed first because each call installs a new bitmap that this panel
    ' owns.
    If Me.TargetThumbnail IsNot Nothing Then
      Me.TargetThumbnail.Dispose()
      Me.TargetThumbnail = Nothing
    End If

    ' Without a watcher or file data there is nothing to check, so the panel counts as valid and
    ' shows the placeholder; this path returns without invalidating the canvas.
    If (Me.m_watcher Is Nothing) OrElse (Not Me.m_watcher.IsFileData) Then
      Me.m_valid = True
      Me.TargetThumbnail = Me.DefaultThumbnail()
      Return
    End If

    Me.m_valid = watcher.FileExists

    If watcher.FileThumbnail Is Nothing Then
      Me.TargetThumbnail = Me.DefaultThumbnail()
    Else
      ' Cloned so the panel can later dispose its own copy without touching the watcher's bitmap.
      Me.TargetThumbnail = DirectCast(Me.m_watcher.FileThumbnail.Clone(), Bitmap)
    End If

    Call Instances.InvalidateCanvas()

  End Sub
  ''' <summary>
  ''' Builds a placeholder bitmap of thumbnail size: a gray hatch, a shadow, then an icon picked by
  ''' file extension. The caller owns the returned bitmap.
  ''' </summary>
  Private Function DefaultThumbnail() As Bitmap

    Dim rec As New Rectangle(0, 0, GH_Canvas.ThumbnailWidth, GH_Canvas.ThumbnailHeight)
    Dim img As New Bitmap(rec.Width, rec.Height, PixelFormat.Format24bppRgb)
    Dim gfx As Graphics = Graphics.FromImage(img)

    Dim hb As New HatchBrush(HatchStyle.DarkUpwardDiagonal, Color.FromArgb(180, 180, 180), Color.FromArgb(220, 220, 220))
    gfx.FillRectangle(hb, rec)
    hb.Dispose()

    GH_GraphicsUtil.ShadowRectangle(gfx, rec, 10, 50)

    ' The extension is upper-cased, so ".gh" and ".Gh" both match ".GH".
    Select Case IO.Path.GetExtension(Me.TargetFile).ToUpperInvariant
      Case ".GH"
        Dim bmp As Bitmap = My.Resources.Res_FileIcons.MRU_GH_32x36
        GH_GraphicsUtil.RenderIcon(gfx, rec, bmp)
        bmp.Dispose()
      Case ".GHX"
        Dim bmp As Bitmap = My.Resources.Res_FileIcons.MRU_GHX_32x36
        GH_GraphicsUtil.RenderIcon(gfx, rec, bmp)
        bmp.Dispose()
      Case Else
        Dim bmp As Bitmap = My.Resources.Res_FileIcons.AssemblyUnk_32
        GH_GraphicsUtil.RenderIcon(gfx, rec, bmp)
        bmp.Dispose()
    End Select

    gfx.Dispose()

    Return img

  End Function

  ''' <summary>
  ''' Moves the image tween toward 1 with a shorter duration argument than MouseLeave uses.
  ''' </summary>
  Public Sub MouseEnter()
    Me.m_imageTween.AdjustAnimation(1, 100)
  End Sub
  Public Sub MouseLeave()
    Me.m_imageTween.AdjustAnimation(0, 200)
  End Sub

#End Region

#Region " Animation "

  Public ReadOnly Property IsAnimating As Boolean
    Get
      ' Either tween still before its After phase means another redraw is needed.
      If Me.m_imageTween.Phase <> GH_AnimationPhase.After Then Return True
      If Me.m_locationTween.Phase <> GH_AnimationPhase.After Then Return True
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Reading returns the tween's interpolated current value, while writing changes only its end
  ''' value ValueB.
  ''' </summary>
  Public Property Location As Point
    Get
      Return Me.m_locationTween.CurrentValue
    End Get
    Set(ByVal value As Point)
      Me.m_locationTween.ValueB = value
    End Set
  End Property
  ''' <summary>
  ''' Start and duration are in milliseconds from now, in UTC. Example: start 50 and duration 200
  ''' give an animation window from now+50ms to now+250ms.
  ''' </summary>
  Public Sub SetNewLocation(point As Point, start As Integer, duration As Integer)

    Dim t0 As DateTime = DateTime.UtcNow
    Dim d0 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * start)
    Dim d1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * start + TimeSpan.TicksPerMillisecond * duration)

    Me.m_locationTween.AdjustAnimation(point, d0, d1)

  End Sub

#End Region

#Region " Layout "

  Public Shared ReadOnly PanelPadding As Integer = Global_Proc.UiAdjust(4)
  Public Shared ReadOnly PanelWidth As Integer = GH_Canvas.ThumbnailWidth
  ''' <summary>
  ''' Shorter than the thumbnail by a UI-scaled 24.
  ''' </summary>
  Public Shared ReadOnly PanelHeight As Integer = GH_Canvas.ThumbnailHeight - Global_Proc.UiAdjust(24)


  ''' <summary>
  ''' The panel is centered on Location; with a width of 200 and Location.X of 300, the left edge is
  ''' at 200.
  ''' </summary>
  Public ReadOnly Property Bounds As Rectangle
    Get
      Dim x As Integer = Location.X - PanelWidth \ 2
      Dim y As Integer = Location.Y - PanelHeight \ 2
      Return New Rectangle(x, y, PanelWidth, PanelHeight)
    End Get
  End Property
  Public ReadOnly Property ClientBounds As Rectangle
    Get
      Dim ret As Rectangle = Bounds
      ret.Inflate(0 - PanelPadding, 0 - PanelPadding)
      Return ret
    End Get
  End Property
  Public ReadOnly Property TextBounds As Rectangle
    Get
      Dim ret As Rectangle = ClientBounds
      Dim w As Single = m_imageTween.CurrentValue
      ' Slides the text down by the tween fraction of the height. Example: Y 10, height 100 and
      ' value 0.5 give Y 60.
      ret.Y = Convert.ToInt32(ret.Y + w * ret.Height)
      Return ret
    End Get
  End Property
  Public ReadOnly Property ImageBounds As Rectangle
    Get
      Dim ret As Rectangle = TextBounds
      ' Sits one pixel plus a full height above the text, so at tween value 1 the image starts one
      ' pixel above the client area, which it then fills.
      ret.Y -= (ret.Height + 1)
      Return ret
    End Get
  End Property

  Public ReadOnly Property DisplayName As String
    Get
      If String.IsNullOrWhiteSpace(Me.TargetFile) Then
        Me._displayFileName = Nothing
        Return String.Empty
      End If
      ' The cache is cleared only when TargetFile is blank.
      If (Me._displayFileName Is Nothing) Then
        Me._displayFileName = TrimString(IO.Path.GetFileNameWithoutExtension(Me.TargetFile))
      End If
      Return Me._displayFileName
    End Get
  End Property
  Public ReadOnly Property DisplayDate As String
    Get
      ' Uses local time. Example: 36 hours gives "1.5 days", and 30 or more days gives "> month".
      Dim diff As TimeSpan = DateTime.Now - Me.TargetDate
      If (diff.TotalDays >= 30) Then Return "> month"
      If (diff.TotalHours >= 24) Then Return String.Format("{0:#0.0} days", diff.TotalDays)
      If (diff.TotalHours >= 1) Then Return String.Format("{0:#0.0} hours", diff.TotalHours)
      Return "< hour"
    End Get
  End Property

  Public Sub RenderPanel(graphics As Graphics)

    graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
    graphics.InterpolationMode = InterpolationMode.NearestNeighbor

    Dim panel_bounds As Rectangle = Bounds
    Dim content_bounds As Rectangle = ClientBounds
    Dim img_bounds As Rectangle = ImageBounds
    Dim txt_bounds As Rectangle = TextBounds
    ' The date line is 20 pixels tall and sits 6 pixels below the top of the text rectangle, so it
    ' slides along with the name.
    Dim date_bounds As Rectangle = txt_bounds : date_bounds.Height = 20 : date_bounds.Y += 6

    Dim surface As Color = Me.Color

    If Not Me.m_valid Then surface = Color.FromArgb(180, 0, 0)

    Dim fill As New SolidBrush(surface)
    graphics.FillRectangle(fill, panel_bounds)
    fill.Dispose()

    ' The clip keeps text that has slid past the client area from drawing over the padding.
    graphics.SetClip(content_bounds)

    If (content_bounds.IntersectsWith(txt_bounds)) Then
      Dim sharp As New SolidBrush(GH_GraphicsUtil.ForegroundColour(surface, 200))
      graphics.DrawString(Me.DisplayName, GH_FontServer.Large, sharp, txt_bounds, GH_TextRenderingConstants.CenterCenter)
      sharp.Dispose()
    End If

    ' MinValue marks a panel without a date, so no age line is drawn.
    If (TargetDate > DateTime.MinValue) AndAlso content_bounds.IntersectsWith(date_bounds) Then
      Dim faint As New SolidBrush(GH_GraphicsUtil.ForegroundColour(surface, 50))
      graphics.DrawString(Me.DisplayDate, GH_FontServer.Large, faint, date_bounds, GH_TextRenderingConstants.CenterCenter)
      faint.Dispose()
    End If

    graphics.ResetClip()

    If content_bounds.IntersectsWith(img_bounds) Then
      ' The clip is narrowed to the visible part of the image rectangle while it slides in.
      Dim clip_bounds As Rectangle = Rectangle.Intersect(content_bounds, img_bounds)
      graphics.SetClip(clip_bounds)
      If Me.m_valid Then
        graphics.DrawImage(Me.TargetThumbnail, img_bounds)
      Else
        Dim sharp As New SolidBrush(GH_GraphicsUtil.ForegroundColour(surface, 200))
        graphics.DrawString("Missing!", GH_FontServer.Large, sharp, img_bounds, GH_TextRenderingConstants.CenterCenter)
        sharp.Dispose()
      End If
      graphics.ResetClip()
    End If

  End Sub

#End Region

End Class
End Namespace
