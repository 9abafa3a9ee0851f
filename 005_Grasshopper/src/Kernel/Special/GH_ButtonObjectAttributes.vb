' Draws the button object on the canvas as a capsule with the nickname on the left and a clickable
' button on the right, and turns left clicks on that button into changes of the owner's
' ButtonDown. Layout computes the two rectangles that hit tests, tooltips and rendering all share.
' A press sets m_captured and ButtonDown and expires the solution; a mouse up, or a move after the
' left button is no longer held, clears both and then either re-solves or only redraws.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Special
  Public Class GH_ButtonObjectAttributes
    Inherits GH_Attributes(Of GH_ButtonObject)

    Sub New(ByVal owner As GH_ButtonObject)
      MyBase.New(owner)
      ' Layout runs at construction so m_button and m_name exist before the first hit test or
      ' tooltip.
      Me.PerformLayout()
      Me.m_captured = False
    End Sub

#Region " Layout "
    Private m_button As RectangleF
    Private m_name As RectangleF

    Protected Overrides Sub Layout()
      ' The pivot is snapped to whole units so the rectangles below fall on whole units.
      Me.Pivot = GH_Convert.ToPoint(Me.Pivot)

      Dim wi_nk As Integer = GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.StandardAdjusted)
      Dim wi_bt As Integer = 50

      ' Padding around the nickname. Worked example: a nickname 34 wide gives a name area 50×22
      ' and a button 50×22, so Bounds is 100×22; after the 2-unit inset below, each inner
      ' rectangle is 46×18.
      wi_nk += 16

      m_name = New RectangleF(Me.Pivot, New Size(wi_nk, 22))
      m_button = New RectangleF(m_name.Right, m_name.Top, wi_bt, m_name.Height)
      Me.Bounds = RectangleF.Union(m_name, m_button)

      ' Insetting happens after the union, so Bounds keeps the full outline while the name and
      ' button areas get a 2-unit margin inside it.
      m_name.Inflate(-2, -2)
      m_button.Inflate(-2, -2)
    End Sub
#End Region

#Region " State Management "

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

#End Region

#Region " Interaction "

    ''' <summary>
    ''' Marks a press that started on this button; it is kept apart from ButtonDown, which the
    ''' remote-panel proxy can also set.
    ''' </summary>
    Dim m_captured As Boolean = False

    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overloads Overrides Sub SetupTooltip(ByVal point As System.Drawing.PointF, ByVal e As Grasshopper.GUI.GH_TooltipDisplayEventArgs)
      If (m_button.Contains(point)) Then
        e.Icon = Owner.Icon_24x24
        e.Title = "Button"
        e.Text = "Click here to toggle the Button state"
        e.Description = String.Format("Normal:  {0}", Owner.ExpressionNormal) & Environment.NewLine & _
                        String.Format("Pressed: {0}", Owner.ExpressionPressed)
      Else
        MyBase.SetupTooltip(point, e)
      End If
    End Sub

    Public Overrides Function RespondToMouseDown(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
      ' Below half zoom the button ignores clicks and the event falls through to the base handler.
      If (e.Button = Windows.Forms.MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation)) Then
        m_captured = True
        Owner.ButtonDown = True
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Capture
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Either flag being set triggers the release. If both values have equal script variables,
      ' the output cannot change, so only the display is expired instead of the whole solution.
      If (Owner.ButtonDown Or m_captured) Then
        m_captured = False
        Owner.ButtonDown = False
        If EqualityComparer(Of Object).Default.Equals(Owner.ValueNormal?.ScriptVariable(), Owner.ValuePressed?.ScriptVariable()) Then
          Owner.OnDisplayExpired(False)
        Else
          Owner.ExpireSolution(True)
        End If
        Return GH_ObjectResponse.Release
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
      ' A captured move with the left button no longer held is treated as a release, so the button
      ' does not stay pressed.
      If (m_captured And e.Button <> Windows.Forms.MouseButtons.Left) Then
        m_captured = False
        Owner.ButtonDown = False
        If EqualityComparer(Of Object).Default.Equals(Owner.ValueNormal?.ScriptVariable(), Owner.ValuePressed?.ScriptVariable()) Then
          Owner.OnDisplayExpired(False)
        Else
          Owner.ExpireSolution(True)
        End If
        Return GH_ObjectResponse.Release
      End If
      Return MyBase.RespondToMouseMove(sender, e)
    End Function

#End Region

#Region " Rendering "

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects
          ' Drawing is skipped when the bounds, widened by 10 units, lie outside the viewport.
          If (canvas.Viewport.IsVisible(Bounds, 10)) Then

            ' The nickname's text alpha follows ZoomFadeLow, so it fades out as the view zooms
            ' out.
            Dim button_fader As Integer = GH_Canvas.ZoomFadeLow
            Dim style As GH_PaletteStyle = New GH_PaletteStyle(Drawing.Color.Empty, Drawing.Color.Empty, Drawing.Color.FromArgb(button_fader, GH_Skin.palette_normal_standard.Text))

            Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal)
            capsule.Font = GH_FontServer.StandardAdjusted
            capsule.AddOutputGrip(Me.OutputGrip.Y)
            capsule.Render(graphics, Me.Selected, Me.Owner.Locked, True)
            capsule.Dispose()

            If (Owner.NickName.Length > 0) Then
              canvas.SetSmartTextRenderingHint()
              Dim brush As New SolidBrush(style.Text)
              graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, brush, m_name, GH_TextRenderingConstants.CenterCenter)
              brush.Dispose()
            End If

            Dim button_shape As GH_Capsule = GH_Capsule.CreateCapsule(m_button, GH_Palette.Black, 1, 9)
            button_shape.RenderEngine.RenderGrips(graphics)

            style = GH_Skin.palette_black_standard
            ' Pressed draws a vertical gradient from the black palette fill to that fill offset by
            ' 100; unpressed draws the standard background and highlight. Outlines are drawn in
            ' both cases.
            If (Owner.ButtonDown) Then
              Dim lgb As New LinearGradientBrush(button_shape.Box, GH_GraphicsUtil.OffsetColour(style.Fill, +0), GH_GraphicsUtil.OffsetColour(style.Fill, 100), LinearGradientMode.Vertical)
              graphics.FillPath(lgb, button_shape.OutlineShape)
              lgb.Dispose()
            Else
              button_shape.RenderEngine.RenderBackground(graphics, canvas.Viewport.Zoom, style)
              button_shape.RenderEngine.RenderHighlight(graphics)
            End If
            button_shape.RenderEngine.RenderOutlines(graphics, canvas.Viewport.Zoom, style)
            button_shape.Dispose()

          End If
      End Select
    End Sub

#End Region

  End Class
End Namespace
