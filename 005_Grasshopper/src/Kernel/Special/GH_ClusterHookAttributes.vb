' Base canvas attributes for cluster hooks, drawn as a 24-unit-high tag whose right end tapers to
' a rounded point (HookOutline), with a name box sized to the nickname. Layout sets NameBounds and
' Bounds, and picking tests points and boxes against the tag outline rather than its bounding
' rectangle. A left double-click opens a property dialog and writes name, nickname and description
' back to the owner with undo, then re-lays out. RenderHookShape and RenderNameShape are drawing
' helpers for derived classes; each fills and edges a shape, then adds a zoom-faded white gradient
' edge.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes

Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Namespace Grasshopper.Kernel.Special
  Public MustInherit Class GH_ClusterHookAttributes(Of T As GH_ClusterHook)
    Inherits GH_Attributes(Of T)

    Public Property NameBounds As RectangleF

    Public Sub New(ByVal owner As T)
      MyBase.New(owner)
    End Sub

    Protected Overrides Sub Layout()
      Pivot = GH_Convert.ToPoint(Pivot)
      ' Width is the nickname plus 10, but at least 40. Example: a nickname 18 wide gives 28,
      ' raised to 40, so NameBounds is 40×16 at pivot+4 and Bounds is 60×24; the extra 20 leaves
      ' room for the tapered right end.
      Dim wi As Integer = GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.StandardAdjusted) + 10
      wi = Math.Max(wi, 40)
      NameBounds = New RectangleF(Pivot.X + 4, Pivot.Y + 4, wi, 16)
      Bounds = New RectangleF(Pivot.X, Pivot.Y, wi + 20, 24)
    End Sub

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Function IsPickRegion(ByVal point As System.Drawing.PointF) As Boolean
      ' The cheap rectangle test rejects most points before a path is built; the path is disposed
      ' after the hit test.
      If Not Bounds.Contains(point) Then Return False
      Dim myPath As GraphicsPath = HookOutline(Bounds, 3)
      Dim bVis As Boolean = myPath.IsVisible(point)
      myPath.Dispose()
      Return bVis
    End Function
    ''' <summary>
    ''' Window picks only when the whole bounds lie inside the box. Crossing is true when contained,
    ''' false when disjoint, and otherwise tests the box against the tag outline. Any other method
    ''' never picks.
    ''' </summary>
    Public Overrides Function IsPickRegion(ByVal box As System.Drawing.RectangleF, ByVal method As GH_PickBox) As Boolean
      Select Case method
        Case GH_PickBox.Window
          Return box.Contains(Bounds)
        Case GH_PickBox.Crossing
          If box.Contains(Bounds) Then
            Return True
          ElseIf Not box.IntersectsWith(Bounds) Then
            Return False
          Else
            Dim myPath As GraphicsPath = HookOutline(Bounds, 3)
            Dim bValue As Boolean = MyBase.SolvePathBoxPick(myPath, box, 1, GH_PickBox.Crossing)
            myPath.Dispose()
            Return bValue
          End If
        Case Else
          Return False
      End Select
    End Function

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button = MouseButtons.Left Then
        Using prop As New GH_ClusterGateWayProperties
          GH_WindowsFormUtil.CenterFormOnCursor(prop, True)
          prop.txtName.Text = Owner.CustomName
          prop.txtNickName.Text = Owner.CustomNickName
          prop.txtDescription.Text = Owner.CustomDescription

          Dim rc As DialogResult = prop.ShowDialog(Instances.DocumentEditor)
          If rc = DialogResult.OK Then
            ' Pressing OK without changing anything returns early, so no undo record or layout
            ' change is made.
            If prop.CustomName.Equals(Owner.CustomName) AndAlso prop.CustomNickName.Equals(Owner.CustomNickName) AndAlso prop.CustomDescription.Equals(Owner.CustomDescription) Then
              'Same values clicked OK... don't update/expire.
              Return GH_ObjectResponse.Handled
            End If

            ' The undo label depends on the hook type and is recorded before the properties
            ' change, so undo restores the old values.
            If TypeOf Owner Is GH_ClusterInputHook Then
              Owner.RecordUndoEvent("Input Properties")
            ElseIf TypeOf Owner Is GH_ClusterOutputHook Then
              Owner.RecordUndoEvent("Output Properties")
            Else
              Owner.RecordUndoEvent("Hook Properties")
            End If

            Owner.CustomName = prop.CustomName
            Owner.CustomNickName = prop.CustomNickName
            Owner.CustomDescription = prop.CustomDescription
            ' The nickname sets the width in Layout, so the layout is expired and the canvas
            ' redrawn to show it.
            ExpireLayout()
            sender.Invalidate()
          End If
        End Using
      End If

      ' Reached after a changed OK, a cancel or a non-left button; the base handler still runs in
      ' each case.
      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    ''' <summary>
    ''' Fills and edges the tag outline with corner radius 3. If ZoomFadeMedium gives a non-zero
    ''' alpha, it also strokes a smaller radius-2 outline, inset by 1 and narrowed a further 0.5,
    ''' with a gradient fading from that alpha of white at the top to transparent at the bottom.
    ''' </summary>
    Protected Sub RenderHookShape(ByVal graphics As Graphics, ByVal zoom As Single, ByVal bounds As RectangleF, ByVal style As GH_PaletteStyle)
      Dim myBrush As Drawing.Brush = style.CreateBrush(bounds, zoom)
      Dim myPath As GraphicsPath = HookOutline(bounds, 3)
      If myPath IsNot Nothing Then
        graphics.FillPath(myBrush, myPath)
        myBrush.Dispose()
        Dim myPen As New Pen(style.Edge)
        graphics.DrawPath(myPen, myPath)
        myPen.Dispose()
        myPath.Dispose()

        Dim alpha As Integer = Convert.ToInt32(0.75 * GH_Canvas.ZoomFadeMedium)
        If alpha > 0 Then
          bounds.Inflate(-1, -1)
          bounds.Width -= 0.5F
          Dim pth As GraphicsPath = HookOutline(bounds, 2)
          If pth IsNot Nothing Then
            Dim lgb As New LinearGradientBrush(bounds, Color.FromArgb(alpha, 255, 255, 255), Color.FromArgb(0, 255, 255, 255), LinearGradientMode.Vertical)
            ' TileFlipXY mirrors the gradient past its rectangle, so pixels on the path's edge do
            ' not wrap to the opposite colour.
            lgb.WrapMode = WrapMode.TileFlipXY
            myPen = New Pen(lgb)
            graphics.DrawPath(myPen, pth)
            myPen.Dispose()
            pth.Dispose()
            lgb.Dispose()
          End If
        End If
      End If
    End Sub
    ''' <summary>
    ''' Nothing is drawn once ZoomFadeLow reaches 0. The style is copied before its fill is blended
    ''' with 150-alpha white, so the caller's style is left unchanged.
    ''' </summary>
    Protected Sub RenderNameShape(ByVal graphics As Graphics, ByVal zoom As Single, ByVal bounds As RectangleF, ByVal style As GH_PaletteStyle)
      Dim alpha As Integer = GH_Canvas.ZoomFadeLow
      If alpha > 0 Then
        Dim myPath As GraphicsPath = GH_CapsuleRenderEngine.CreateRoundedRectangle(bounds, 1)
        If myPath IsNot Nothing Then
          style = New GH_PaletteStyle(style.Fill, style.Edge, style.Text)
          style.Fill = GH_GraphicsUtil.BlendColour(style.Fill, Color.FromArgb(150, Color.White))

          Dim myBrush As Drawing.Brush = Nothing
          ' At full opacity the style's own brush is used; while fading, a flat fill carrying the
          ' fade alpha is used instead.
          If alpha = 255 Then
            myBrush = style.CreateBrush(bounds, zoom)
          Else
            myBrush = New SolidBrush(Color.FromArgb(alpha, style.Fill))
          End If

          graphics.FillPath(myBrush, myPath)
          myBrush.Dispose()

          Dim myPen As New Pen(Color.FromArgb(alpha, style.Edge))
          graphics.DrawPath(myPen, myPath)
          myPen.Dispose()
          myPath.Dispose()

          alpha = Convert.ToInt32(0.75 * GH_Canvas.ZoomFadeMedium)
          If alpha > 0 Then
            ' The rim sits 1 unit outside the name box, with its gradient reversed: transparent at
            ' the top and brightest at the bottom.
            bounds.Inflate(1, 1)
            Dim pth As GraphicsPath = GH_CapsuleRenderEngine.CreateRoundedRectangle(bounds, 2)
            If pth IsNot Nothing Then
              Dim lgb As New LinearGradientBrush(bounds, Color.FromArgb(0, 255, 255, 255), Color.FromArgb(alpha, 255, 255, 255), LinearGradientMode.Vertical)
              lgb.WrapMode = WrapMode.TileFlipXY
              myPen = New Pen(lgb)
              graphics.DrawPath(myPen, pth)
              myPen.Dispose()
              pth.Dispose()
              lgb.Dispose()
            End If
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Builds a closed tag outline: square left side with radius-sized rounded corners, with the
    ''' right end tapering over half the height to a rounded point at mid-height. The factors are
    ''' √2−1, 1−√2/2 and √2/2 (45° geometry), which place the arc ends where the 45° slopes meet the
    ''' rounded corners. Example: for a 60×24 rect at x=0 with radius 3, the taper starts near
    ''' x=46.76 and the point's arc sits at x≈57.88.
    ''' </summary>
    Public Shared Function HookOutline(ByVal rec As RectangleF, ByVal radius As Single) As Drawing2D.GraphicsPath
      Dim h As Single = rec.Height / 2
      Dim r As Single = radius
      Dim rd As Single = radius * 0.41421F
      Dim rs As Single = radius * 0.29289F
      Dim rt As Single = radius * 0.70711F

      Dim xl0 As Single = rec.X
      Dim xl1 As Single = rec.X + r
      Dim xr0 As Single = (rec.Right - h) - rd
      Dim xr1 As Single = (rec.Right - h) + rs
      Dim xr2 As Single = rec.Right - rt

      Dim yu0 As Single = rec.Y
      Dim yu1 As Single = rec.Y + rs
      Dim yu2 As Single = rec.Y + r

      Dim ym0 As Single = (rec.Y + h) - rt
      Dim ym1 As Single = rec.Y + h + rt

      Dim yb0 = rec.Bottom - r
      Dim yb1 = rec.Bottom - rs
      Dim yb2 = rec.Bottom

      Dim myPath As New GraphicsPath

      ' The five arcs are appended in order around the shape: top-left, top of the taper, point,
      ' bottom of the taper and bottom-left; the path's figure joins their ends with straight
      ' edges.
      GH_GraphicsUtil.AppendArc(New PointF(xl0, yu2), New PointF(xl1, yu0), New SizeF(0, -1), myPath)
      GH_GraphicsUtil.AppendArc(New PointF(xr0, yu0), New PointF(xr1, yu1), New SizeF(1, 0), myPath)
      GH_GraphicsUtil.AppendArc(New PointF(xr2, ym0), New PointF(xr2, ym1), New SizeF(1, 1), myPath)
      GH_GraphicsUtil.AppendArc(New PointF(xr1, yb1), New PointF(xr0, yb2), New SizeF(-1, 1), myPath)
      GH_GraphicsUtil.AppendArc(New PointF(xl1, yb2), New PointF(xl0, yb0), New SizeF(-1, 0), myPath)

      myPath.CloseFigure()
      Return myPath
    End Function

  End Class
End Namespace
