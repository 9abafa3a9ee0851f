' Draws the Boolean toggle on the canvas and turns left double-clicks on its button into value
' flips. Render builds temporary capsules on every frame: the main body carrying the output grip,
' the nickname faded by zoom inside m_name, and a black button inside m_button labelled True or
' False. Mouse-down and double-click only act when the press is on m_button at zoom 0.5 or more.
' Otherwise they defer to the base class.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special
  Partial Public Class GH_BooleanToggleAttributes
    Inherits GH_Attributes(Of GH_BooleanToggle)

    Public Sub New(ByVal owner As GH_BooleanToggle)
      MyBase.New(owner)
      ' Layout runs at once, so the bounds are ready before the first hit test or render.
      PerformLayout()
    End Sub

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides Sub SetupTooltip(ByVal point As System.Drawing.PointF, ByVal e As GUI.GH_TooltipDisplayEventArgs)
      ' Only the button area gets the toggle-specific tooltip. Anywhere else shows the base
      ' tooltip.
      If (m_button.Contains(point)) Then
        e.Icon = Owner.Icon_24x24
        e.Title = "Boolean Toggle"
        e.Text = "Double click here to toggle the Boolean state"
        Return
      End If

      MyBase.SetupTooltip(point, e)
    End Sub

    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' A left press on the button at zoom 0.5 or more returns Handled, so the base handling is
      ' skipped for that press. The double-click handler below uses the same test.
      If (e.Button = Windows.Forms.MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation)) Then
        Return GH_ObjectResponse.Handled
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = Windows.Forms.MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation)) Then
        ' Undo is recorded before the value flips. Below zoom 0.5 the button is ignored and the
        ' base class handles the double-click.
        Owner.RecordUndoEvent("Toggle")
        Owner.Value = Not Owner.Value()
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Handled
      End If
      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As System.Drawing.Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects

          ' Nothing is drawn when Bounds, widened by a margin of 10, is off screen.
          If (canvas.Viewport.IsVisible(Bounds, 10) = False) Then Return

          Dim caps As GH_PaletteStyle

          ' This style is used only for the nickname's text colour.
          caps = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, True)

          '----------------------------------------------------------------------------------------
          '  This is the object body
          '----------------------------------------------------------------------------------------

          Dim mainbody As GH_Capsule
          mainbody = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal)
          mainbody.Font = GH_FontServer.Standard

          mainbody.AddOutputGrip(OutputGrip.Y)

          mainbody.Render(graphics, Selected, Owner.Locked, True)
          mainbody.Dispose()


          '----------------------------------------------------------------------------------------
          '  This is the component nickname
          '----------------------------------------------------------------------------------------
          Dim alpha_main As Integer = GH_Canvas.ZoomFadeLow
          ' The nickname is skipped when the zoom fade gives alpha 0 or when the nickname is
          ' empty.
          If alpha_main > 0 AndAlso Owner.NickName.Length > 0 Then
            Dim brush As New SolidBrush(Color.FromArgb(alpha_main, caps.Text))
            graphics.DrawString(Owner.NickName, GH_FontServer.Standard, brush, m_name, GH_TextRenderingConstants.CenterCenter)
            brush.Dispose()
          End If

          '----------------------------------------------------------------------------------------
          '  This is the button
          '----------------------------------------------------------------------------------------

          Dim button_palette As GH_Palette
          button_palette = GH_Palette.Black

          Dim pblack As GH_PaletteStyle = GH_Skin.palette_black_standard

          ' The button capsule is created, rendered and disposed within this call, like the main
          ' body, so nothing is cached between frames.
          Dim button As GH_Capsule = GH_Capsule.CreateCapsule(m_button, button_palette, 1, 0)
          button.TextOrientation = GH_Orientation.horizontal_center
          button.Font = GH_FontServer.StandardItalic
          button.Text = TernaryIf(Owner.Value, "True", "False")

          ' The selection flag is always False here, whatever Selected is, so the button looks the
          ' same whether or not the object is selected.
          button.Render(graphics, False, Owner.Locked, False)

          button.Dispose()

      End Select
    End Sub


  End Class
End Namespace
