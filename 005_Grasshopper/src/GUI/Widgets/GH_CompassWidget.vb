' Draws a small compass on the canvas. Its arrow points back towards the canvas origin, and it can
' add short ticks towards every active object or only towards the selected ones. Visibility and
' the two tick modes are shared by all compasses, saved to the settings when they change and
' announced through shared events. The position is a per-instance fraction of the viewport and is
' also saved. A left press inside the circle captures the mouse, each drag move turns the cursor
' into a new ratio and redraws, and the release lets go.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Imports System.Drawing
Imports System.Math

Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI.Widgets
  Public Class GH_CompassWidget
    Inherits GH_CanvasWidget_FixedObject

#Region "Properties"
    Public Shared Event WidgetVisibleChanged()
    Public Shared Event WidgetDrawModeChanged()
    ''' <summary>
    ''' Shared by the compass of every canvas, read from the settings once.
    ''' </summary>
    Private Shared m_showWidget As Boolean = Instances.Settings.GetValue("Widget.Compass.Show", True)
    Private Shared m_drawObjects As Boolean = Instances.Settings.GetValue("Widget.Compass.Objects", True)
    Private Shared m_drawSelected As Boolean = Instances.Settings.GetValue("Widget.Compass.Selected", False)
    ''' <summary>
    ''' Each instance has its own value, but every setter call writes the same two settings keys, so
    ''' a compass created later starts wherever the last one was dragged.
    ''' </summary>
    Private m_ratio As New SizeF(CSng(Instances.Settings.GetValue("Widget.Compass.RatioX", 1.0)), CSng(Instances.Settings.GetValue("Widget.Compass.RatioY", 1.0)))

    Public Shared Property SharedVisible As Boolean
      Get
        Return m_showWidget
      End Get
      Set(value As Boolean)
        If m_showWidget = value Then Return
        m_showWidget = value
        Instances.Settings.SetValue("Widget.Compass.Show", value)
        RaiseEvent WidgetVisibleChanged()
      End Set
    End Property
    ''' <summary>
    ''' Whether the compass draws a tick towards every object.
    ''' </summary>
    Public Shared Property DrawObjects As Boolean
      Get
        Return m_drawObjects
      End Get
      Set(value As Boolean)
        If m_drawObjects = value Then Return
        m_drawObjects = value
        Instances.Settings.SetValue("Widget.Compass.Objects", value)
        RaiseEvent WidgetDrawModeChanged()
      End Set
    End Property
    ''' <summary>
    ''' Whether the ticks are limited to the selected objects.
    ''' </summary>
    Public Shared Property DrawSelectionOnly As Boolean
      Get
        Return m_drawSelected
      End Get
      Set(value As Boolean)
        If m_drawSelected = value Then Return
        m_drawSelected = value
        Instances.Settings.SetValue("Widget.Compass.Selected", value)
        RaiseEvent WidgetDrawModeChanged()
      End Set
    End Property
    ''' <summary>
    ''' Forwards to the shared flag, so hiding the compass on one canvas hides it on all of them.
    ''' </summary>
    Public Overrides Property Visible As Boolean
      Get
        Return SharedVisible
      End Get
      Set(value As Boolean)
        SharedVisible = value
      End Set
    End Property
    ''' <summary>
    ''' Where the compass sits, as a fraction of the viewport width and height.
    ''' </summary>
    Public Overrides Property Ratio As SizeF
      Get
        Return m_ratio
      End Get
      Set(value As SizeF)
        m_ratio = value
        Instances.Settings.SetValue("Widget.Compass.RatioX", CDbl(value.Width))
        Instances.Settings.SetValue("Widget.Compass.RatioY", CDbl(value.Height))
      End Set
    End Property
    Public Overrides ReadOnly Property Size As Size
      Get
        Return New Size(2 * Radius, 2 * Radius)
      End Get
    End Property
    Public Overrides ReadOnly Property Padding As Integer
      Get
        Return 12
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_24x24 As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Widget_Compass_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "Compass"
      End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
      Get
        Return "Find your way home"
      End Get
    End Property
    ''' <summary>
    ''' Measured in control pixels. Contains scales it by the zoom to compare in canvas units, while
    ''' rendering uses it unscaled.
    ''' </summary>
    Public Overloads ReadOnly Property Radius() As Integer
      Get
        Return 20
      End Get
    End Property

#End Region

#Region "Mouse Events"
    Public Overrides Function Contains(ByVal pt_control As Point, ByVal Pt As PointF) As Boolean

      Dim Dist2 As Double
      ' Compass centre in canvas coordinates, so the hit test works in the same space as Pt.
      Dim BasePoint As PointF = Me.CanvasLocation(Owner.Viewport)
      Dist2 = ((Pt.X - BasePoint.X) ^ 2 + (Pt.Y - BasePoint.Y) ^ 2)
      ' Squared distances avoid a square root. Example: at zoom 2 the inverse is 0.5, so a point
      ' is inside when it lies within 10 canvas units, which is still 20 pixels on screen.
      Return (Dist2 < (Radius * Owner.Viewport.ZoomInverse) ^ 2)
    End Function

    ''' <summary>
    ''' Moves the compass to a canvas point, kept as a fraction of the viewport.
    ''' </summary>
    Private Sub SetNewRatio(ByVal vp As GH_Viewport, ByVal pt As PointF)
      ' Cursor position in control space. Example: c.X = 300 on a 600-wide viewport gives a width
      ' ratio of 0.5. Points outside the viewport clamp to 0 or 1, and Max(1, ...) keeps a
      ' zero-sized viewport from dividing by zero.
      Dim c As PointF = vp.ProjectPoint(pt)
      Ratio = New SizeF(Math.Max(0.0F, Math.Min(1.0F, c.X / Math.Max(1, vp.Width))), Math.Max(0.0F, Math.Min(1.0F, c.Y / Math.Max(1, vp.Height))))
    End Sub

    Public Overrides Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse
      Select Case e.KeyCode
        Case Windows.Forms.Keys.Escape
          Return GH_ObjectResponse.Release
      End Select
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If Not Contains(e.ControlLocation, e.CanvasLocation) Then Return GH_ObjectResponse.Ignore

      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left
          ' Capturing sends the following moves and the release to this widget until
          ' RespondToMouseUp or Escape lets go.
          Instances.CursorServer.AttachCursor(sender, "GH_HandClosed")
          Return GH_ObjectResponse.Capture

        Case Windows.Forms.MouseButtons.Right
          Return MyBase.RespondToMouseDown(sender, e)

      End Select
    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      Select Case e.Button
          'Dragging
        Case Windows.Forms.MouseButtons.Left
          ' While dragging, each move recomputes and saves Ratio, then refreshes so the compass
          ' follows the cursor.
          SetNewRatio(sender.Viewport, e.CanvasLocation)
          sender.Refresh()
          Return GH_ObjectResponse.Ignore

          'Hovering?
        Case Windows.Forms.MouseButtons.None
          Instances.CursorServer.AttachCursor(sender, "GH_HandOpen")
          Return GH_ObjectResponse.Handled

      End Select

      Return GH_ObjectResponse.Ignore
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Return GH_ObjectResponse.Release
    End Function
#End Region

#Region "Rendering"
    Protected Overrides Sub Render_Internal(ByVal Canvas As GH_Canvas, ByVal pControlAnchor As Point, ByVal pCanvasAnchor As PointF, ByVal fControlFrame As Rectangle, ByVal fCanvasFrame As RectangleF)

      'Define center
      Dim zeroPoint As Point = Canvas.Viewport.Target
      ' Offset in control pixels from the viewport target to the anchor. Its negation is where the
      ' target lies once the origin is moved to the anchor.
      zeroPoint.X = pControlAnchor.X - zeroPoint.X
      zeroPoint.Y = pControlAnchor.Y - zeroPoint.Y

      'Store current layer drawing matrix 
      Dim m_backup As System.Drawing.Drawing2D.Matrix = Canvas.Graphics.Transform

      'Define arrow layer matrix and set as active
      Dim m As New System.Drawing.Drawing2D.Matrix
      ' The transform is replaced, not multiplied, so everything below is in unzoomed control
      ' pixels with the compass centre at 0,0. The saved matrix is restored at the end.
      m.Translate(pControlAnchor.X, pControlAnchor.Y)
      Canvas.Graphics.Transform = m
      Canvas.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality


      'Define important rectangles
      Dim outerRectangle As New Rectangle(-1 * Radius, -1 * Radius, 2 * Radius, 2 * Radius)

      'Pointer angle
      Dim Th As Double = Atan2(pCanvasAnchor.X, pCanvasAnchor.Y) + PI
      'Distance to target
      Dim TargetD2 As Double = (zeroPoint.X) ^ 2 + (zeroPoint.Y) ^ 2
      'Create Circle path to mimic status of arrow
      Dim arrowPath As New Drawing2D.GraphicsPath

      ' Th is the angle of the anchor's canvas position from Atan2(X, Y), turned by PI so that the
      ' Sin/Cos pairs below point back towards the canvas origin. Example: an anchor at canvas
      ' (100, 0) gives 3PI/2 and a tip at (-20, 0). When the target lies inside the disc (squared
      ' pixel distance under 400), a 6-pixel dot is drawn at the target instead of the arrow.
      If TargetD2 < (Radius ^ 2) Then
        arrowPath.AddEllipse(New Rectangle(-zeroPoint.X - 3, -zeroPoint.Y - 3, 6, 6))
      Else
        ' Triangle with its tip on the rim at radius 20 and two base corners at radius 15, each
        ' 0.2 radians to one side of the pointing direction.
        arrowPath.AddLines(New PointF() {New PointF(Convert.ToSingle(Radius * Sin(Th)), Convert.ToSingle(Radius * Cos(Th))), _
                                         New PointF(Convert.ToSingle((Radius - 5) * Sin(Th + 0.2)), Convert.ToSingle((Radius - 5) * Cos(Th + 0.2))), _
                                         New PointF(Convert.ToSingle((Radius - 5) * Sin(Th - 0.2)), Convert.ToSingle((Radius - 5) * Cos(Th - 0.2)))})
        arrowPath.CloseFigure()
      End If

      Dim unselectedPath As New Drawing2D.GraphicsPath
      Dim selectedPath As New Drawing2D.GraphicsPath

      If DrawObjects AndAlso Canvas.Document IsNot Nothing Then
        For Each obj As IGH_DocumentObject In Canvas.Document.Objects
          ' Only active objects count. With DrawSelectionOnly off every one of them passes,
          ' otherwise just the selected ones.
          If TypeOf obj Is IGH_ActiveObject AndAlso (obj.Attributes.Selected OrElse Not DrawSelectionOnly) Then
            Dim rfc As RectangleF = obj.Attributes.Bounds
            Dim fc As New PointF(rfc.Left + 0.5F * rfc.Width, rfc.Top + 0.5F * rfc.Height)
            Dim ca As PointF = pCanvasAnchor
            Dim cf As PointF = fc
            ' Turns the anchor-to-centre direction into a segment running from 20 to 30 pixels out
            ' from the compass centre, in the anchored pixel space set above.
            ScaleSegment(ca, cf, Radius, Radius + 10)

            If obj.Attributes.Selected Then
              selectedPath.AddLine(ca, cf)
              ' Starting a new figure keeps the next segment from being joined to this one.
              selectedPath.StartFigure()
            Else
              unselectedPath.AddLine(ca, cf)
              unselectedPath.StartFigure()
            End If
          End If
        Next
      End If

      'Create brushes and pens
      Dim bl As Color = Color.FromArgb(200, 0, 0, 0)
      Dim wh As Color = Color.FromArgb(100, 255, 255, 255)
      Dim blackBrush As New SolidBrush(bl)
      Dim whiteBrush As New SolidBrush(wh)
      Dim blackPen As New Pen(bl, 1)
      Dim whitePen As New Pen(wh, 1)
      Dim corrPen As New Pen(bl, 2)
      Dim selcPen As New Pen(Color.FromArgb(150, 0, 0), 2)
      corrPen.EndCap = Drawing2D.LineCap.ArrowAnchor
      selcPen.EndCap = Drawing2D.LineCap.ArrowAnchor


      'Draw objects
      Canvas.Graphics.FillEllipse(whiteBrush, outerRectangle)
      Canvas.Graphics.DrawEllipse(blackPen, outerRectangle)
      Canvas.Graphics.FillPath(blackBrush, arrowPath)

      ' Selected ticks are drawn last so their red strokes lie on top, with each arrow cap at the
      ' outer end pointing towards its object.
      Canvas.Graphics.DrawPath(corrPen, unselectedPath)
      Canvas.Graphics.DrawPath(selcPen, selectedPath)

      'Revert to prior matrix and clean up
      Canvas.Graphics.Transform = m_backup
      blackBrush.Dispose()
      whiteBrush.Dispose()
      blackPen.Dispose()
      whitePen.Dispose()
      corrPen.Dispose()
      selcPen.Dispose()
      m.Dispose()
      unselectedPath.Dispose()
      selectedPath.Dispose()
      arrowPath.Dispose()

    End Sub

#End Region

    Protected Function ScaleSegment(ByRef A As PointF, ByRef B As PointF, ByVal d0 As Double, ByVal d1 As Double) As Boolean

      ' Takes the squared length from A to B, then its root. A zero length, when an object's
      ' centre coincides with the anchor, divides by zero below and gives non-finite coordinates.
      Dim ln As Double = (A.X - B.X) * (A.X - B.X) + (A.Y - B.Y) * (A.Y - B.Y)
      ln = Sqrt(ln)
      Dim nA As PointF = A
      Dim nB As PointF = B
      ' Both outputs are the unit direction from A to B scaled to d0 and d1, measured from the
      ' origin rather than from A. Example: A = (0,0), B = (30,40), d0 = 20 and d1 = 30 give A =
      ' (12,16) and B = (18,24).
      A.X = Convert.ToSingle(d0 / ln * (nB.X - nA.X))
      A.Y = Convert.ToSingle(d0 / ln * (nB.Y - nA.Y))
      B.X = Convert.ToSingle(d1 / ln * (nB.X - nA.X))
      B.Y = Convert.ToSingle(d1 / ln * (nB.Y - nA.Y))
      Return True
    End Function


  End Class


End Namespace
