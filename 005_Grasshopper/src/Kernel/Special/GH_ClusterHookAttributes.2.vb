' Base attributes for cluster hooks. Layout places a hook box centred on the pivot and a wider
' name box above it. Point picking tests only the hook box, while window and crossing selection
' test only the name box. The two render helpers fill a rounded HookOutline with a capsule
' gradient and stroke its edge, and both draw nothing at or below ShowIconsMinZoom.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports System.Drawing
Imports Grasshopper.GUI
Imports System.Drawing.Drawing2D

Namespace Grasshopper.Kernel.Special


  Public MustInherit Class GH_ClusterHookAttributes(Of T As GH_ClusterHook)
    Inherits GH_Attributes(Of T)

#Region "FIELDS"

    ''' <summary>
    ''' Set by Layout; box picking tests this rectangle rather than m_bounds.
    ''' </summary>
    Public Property NameBounds As RectangleF


#End Region

    Protected Sub New(ByVal owner As T)
      MyBase.New(owner)
    End Sub

    Protected Overrides Sub Layout()
      ' The hook box is IO_WIDTH wide and IO_RADIUS high, centred on the pivot in both directions.
      m_bounds = New RectangleF(m_pivot.X - IO_WIDTH * 0.5F, m_pivot.Y - IO_RADIUS * 0.5F, IO_WIDTH, IO_RADIUS)

      ' With a font height of 12, the offset is 21. The name box is then 2 * (21 + TEXT_WIDTH)
      ' wide and starts 21 + TEXT_WIDTH / 2 left of the pivot, before being shifted 10.5 right and
      ' 3 up.
      Dim nameOffset As Single = (MainFont.Height * 1.75)

      Dim br As New RectangleF(m_pivot.X - nameOffset - TEXT_WIDTH * 0.5F, m_pivot.Y - CAPSULE_RADIUS * 1.5F, 2 * (nameOffset + TEXT_WIDTH), CAPSULE_RADIUS)
      br.Offset(0.5 * nameOffset, -3.0)

      NameBounds = br
    End Sub

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return m_bounds.Contains(point)
    End Function
    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      ' Window selection needs the whole name box inside the selection box and crossing selection
      ' needs any overlap. Any other pick method returns False.
      Select Case method
        Case GH_PickBox.Window
          Return box.Contains(Me.NameBounds)
        Case GH_PickBox.Crossing
          Return box.IntersectsWith(Me.NameBounds)
      End Select
      Return False
    End Function

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Double clicks are ignored when the owner's document holds no objects.
      If Me.Owner.OnPingDocument().DocumentObjects.Count = 0 Then
        Return GH_ObjectResponse.Ignore
      End If

      Return MyBase.RespondToMouseDoubleClick(sender, e)

    End Function

    Protected Sub RenderHookShape(ByVal graphics As Graphics, ByVal zoom As Single, ByVal bounds As RectangleF, ByVal style As GH_PaletteStyle)

      If zoom <= GH_Attributes(Of IGH_DocumentObject).ShowIconsMinZoom Then Return

      If style IsNot Nothing Then
        ' The outline follows m_bounds while the gradient spans the bounds argument. The radius
        ' passed is half of CAPSULE_RADIUS, which HookOutline doubles into the arc size.
        Using outline As GraphicsPath = HookOutline(m_bounds, CAPSULE_RADIUS * 0.5F)
          Using gradientBrush As LinearGradientBrush = GH_GraphicsUtil.CapsuleGradient(bounds, style.Fill, style.Edge)

            graphics.FillPath(gradientBrush, outline)
          End Using

          graphics.DrawPath(style.Edge, outline)
        End Using
      End If

    End Sub


    Protected Sub RenderNameShape(ByVal graphics As Graphics, ByVal zoom As Single, ByVal bounds As RectangleF, ByVal style As GH_PaletteStyle)

      If zoom <= GH_Attributes(Of IGH_DocumentObject).ShowIconsMinZoom Then Return

      If style IsNot Nothing Then
        ' Unlike RenderHookShape, the outline and the gradient both follow the bounds argument.
        Using outline As GraphicsPath = HookOutline(bounds, CAPSULE_RADIUS * 0.5F)
          Using gradientBrush As LinearGradientBrush = GH_GraphicsUtil.CapsuleGradient(bounds, style.Fill, style.Edge)

            graphics.FillPath(gradientBrush, outline)
          End Using

          graphics.DrawPath(style.Edge, outline)
        End Using
      End If

    End Sub

    ''' <summary>
    ''' Builds a rounded rectangle from four quarter arcs, clockwise from the top-right corner;
    ''' radius 3 gives 6 by 6 corner arcs. The caller owns the returned path and must dispose it.
    ''' </summary>
    Public Shared Function HookOutline(ByVal rec As RectangleF, ByVal radius As Single) As GraphicsPath
      Dim gp_hook As GraphicsPath = New GraphicsPath()
      gp_hook.StartFigure()

      Dim radius_double As Single = radius * 2

      gp_hook.AddArc(rec.Right - radius_double, rec.Top, radius_double, radius_double, -90, 90)
      gp_hook.AddArc(rec.Right - radius_double, rec.Bottom - radius_double, radius_double, radius_double, 0, 90)
      gp_hook.AddArc(rec.Left, rec.Bottom - radius_double, radius_double, radius_double, 90, 90)
      gp_hook.AddArc(rec.Left, rec.Top, radius_double, radius_double, 180, 90)
      gp_hook.CloseFigure()

      Return gp_hook
    End Function

  End Class
End Namespace
