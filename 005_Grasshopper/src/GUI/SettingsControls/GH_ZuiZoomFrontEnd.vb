' Binds a slider to the canvas zoom threshold stored in CentralSettings, with the slider value
' being that threshold in percent. On load the slider is synced from the setting and given a
' custom background painter, and the control subscribes to setting changes and canvas repaints.
' Those hooks are removed when the handle is destroyed. Moving the slider writes the setting back
' and invalidates the canvas. The background also marks where the active canvas's current zoom
' falls on the same scale.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_ZuiZoomFrontEnd

  Private Sub GH_ZuiZoomFrontEnd_Load(sender As Object, e As EventArgs) Handles Me.Load

    ZuiZoomLevelChanged()
    ZuiSlider.InternalSlider.RenderDelegate_Background = New GH_SliderBase.DrawSliderChannel(AddressOf PaintSliderBackground)

    ' External changes to the setting move the slider, and each canvas repaint refreshes the
    ' slider so its zoom markers follow the viewport.
    AddHandler CentralSettings.CanvasZuiZoomLevelChanged, AddressOf ZuiZoomLevelChanged
    If Instances.ActiveCanvas IsNot Nothing Then
      AddHandler Instances.ActiveCanvas.CanvasPostPaintWidgets, AddressOf CanvasRedrawn
    End If

  End Sub

  ''' <summary>
  ''' Undoes every hook installed in Load.
  ''' </summary>
  Private Sub GH_ZuiZoomFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
    ZuiSlider.InternalSlider.RenderDelegate_Background = Nothing
    RemoveHandler CentralSettings.CanvasZuiZoomLevelChanged, AddressOf ZuiZoomLevelChanged

    If Instances.ActiveCanvas IsNot Nothing Then
      RemoveHandler Instances.ActiveCanvas.CanvasPostPaintWidgets, AddressOf CanvasRedrawn
    End If
  End Sub

  Private Sub PaintSliderBackground(slider As GH_SliderBase, G As Graphics)

    Dim t As Integer = 0
    Dim b As Integer = ZuiSlider.Height
    Dim l As Integer = 0
    ' The grip centre splits the channel: the part left of it is filled green and the part right
    ' of it orange.
    Dim mid As Integer = Convert.ToInt32(0.5 * (slider.Grip.Left + slider.Grip.Right))
    Dim r As Integer = ZuiSlider.Width

    Dim bottom As Rectangle = Rectangle.FromLTRB(l, t, mid, b)
    Dim top As Rectangle = Rectangle.FromLTRB(mid, t, r, b)

    Dim slide As Rectangle = ZuiSlider.ClientRectangle
    ' Shrinks the text area so the labels sit 3 pixels in from each edge.
    slide.Inflate(-3, 0)

    Dim bot_brush As New SolidBrush(Color.FromArgb(165, 245, 35))
    Dim top_brush As New SolidBrush(Color.FromArgb(255, 155, 0))
    Dim text_brush As New SolidBrush(Color.FromArgb(150, Color.Black))
    G.FillRectangle(bot_brush, bottom)
    G.FillRectangle(top_brush, top)

    G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
    G.DrawString("Hidden", GH_FontServer.StandardItalic, text_brush, slide, GH_TextRenderingConstants.NearCenter)
    G.DrawString("Shown", GH_FontServer.StandardItalic, text_brush, slide, GH_TextRenderingConstants.FarCenter)

    bot_brush.Dispose()
    top_brush.Dispose()
    text_brush.Dispose()

    If Instances.ActiveCanvas IsNot Nothing Then
      Dim zoom As Double = Instances.ActiveCanvas.Viewport.Zoom * 100.0F
      ' The probe copies the slider's bounds, range and formatting so its Grip is laid out exactly
      ' as the real one would be at the canvas zoom. For example, a zoom of 1.5 gives value 150.
      Dim probe As New GH_SliderBase
      probe.Bounds = slider.Bounds
      probe.DecimalPlaces = slider.DecimalPlaces
      probe.Font = slider.Font
      probe.FormatMask = slider.FormatMask
      probe.GripDisplay = slider.GripDisplay
      probe.Maximum = slider.Maximum
      probe.Minimum = slider.Minimum
      probe.Padding = slider.Padding
      probe.Type = slider.Type
      probe.Value = Convert.ToDecimal(zoom)
      Dim p As RectangleF = probe.Grip

      Dim gx As Integer = Convert.ToInt32(p.X + 0.5 * p.Width)
      G.SmoothingMode = SmoothingMode.AntiAlias
      ' Small triangles at the top and bottom edges point inward at the zoom position.
      G.FillPolygon(Brushes.Black, {New Point(gx, t + 4), New Point(gx - 4, t), New Point(gx + 4, t)})
      G.FillPolygon(Brushes.Black, {New Point(gx, b - 5), New Point(gx - 5, b), New Point(gx + 5, b)})
    End If

  End Sub

  Private Sub CanvasRedrawn(sender As GH_Canvas)
    ZuiSlider.Refresh()
  End Sub

  Private Sub ZuiZoomLevelChanged()
    ' A setting of 0.75 becomes 75, and the slider is only assigned when it differs.
    Dim val As Integer = Convert.ToInt32(CentralSettings.CanvasZuiZoomLevel * 100.0)
    If ZuiSlider.Value <> val Then
      ZuiSlider.Value = val
    End If
  End Sub

  Private Sub ZuiSlider_ValueChanged(sender As Object, e As GH_SliderEventArgs) Handles ZuiSlider.ValueChanged
    ' This is the inverse of ZuiZoomLevelChanged, so 75 becomes 0.75. The canvas is invalidated so
    ' it redraws under the new threshold.
    CentralSettings.CanvasZuiZoomLevel = Convert.ToSingle(e.Value / 100D)
    Call Instances.InvalidateCanvas()
  End Sub
End Class
End Namespace
