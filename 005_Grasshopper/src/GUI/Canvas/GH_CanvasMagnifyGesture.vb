' Turns a trackpad pinch into a zoom of the parent canvas's viewport around the pointer, then
' tells the canvas the viewport changed and redraws it.
Imports AppKit
Imports CoreGraphics

Namespace Grasshopper.GUI.Canvas
  Class GH_CanvasMagnifyGesture : Inherits NSMagnificationGestureRecognizer
    Private m_parent As GH_Canvas
    Public Sub New(parent As GH_Canvas)
      m_parent = parent
    End Sub

    Public Overrides Sub Magnify(magnifyEvent As NSEvent)
      MyBase.Magnify(magnifyEvent)
      Dim d As Double = magnifyEvent.Magnification
      Dim loc As CGPoint = magnifyEvent.LocationInWindow
      loc = MyBase.View.ConvertPointFromView(loc, Nothing)
      ' Measures Y from the top when the view is not flipped, so the pointer matches the viewport
      ' target's coordinates.
      If Not MyBase.View.IsFlipped Then loc.Y = MyBase.View.Frame.Height - loc.Y

      Dim oldZoom As Single = m_parent.Viewport.Zoom
      ' Magnification is relative to the current zoom: zoom 2 with d 0.1 gives 2.2, which is then
      ' clamped to between 0.05 and 50.
      Dim newZoom As Single = oldZoom + CSng(d) * oldZoom
      newZoom = Math.Max(newZoom, 0.05F)
      newZoom = Math.Min(newZoom, 50.0F)

      If (Math.Abs(newZoom - oldZoom) < 0.000001F) Then Return
      ' Scaling the target's offset from the pointer by the zoom ratio keeps the canvas point
      ' under the pointer still.
      Dim vector As Rhino.Geometry.Vector3d = New Rhino.Geometry.Vector3d(m_parent.Viewport.Tx - loc.X, m_parent.Viewport.Ty - loc.Y, 0.0)
      vector *= newZoom / oldZoom
      m_parent.Viewport.Target = New Point(loc.X + vector.X, loc.Y + vector.Y)
      m_parent.Viewport.Zoom = newZoom
      m_parent.OnViewportChanged()
      m_parent.Refresh()
    End Sub
  End Class

End Namespace
