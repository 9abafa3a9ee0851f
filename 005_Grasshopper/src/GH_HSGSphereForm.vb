' Shows an interactive colour sphere on a form. The sphere is created the first time the form gets
' a size, and it is re-bounded to the client area on every later resize. Mouse events are passed
' to the sphere, and the form repaints only when the sphere's handler returns True. Painting
' clears the background and then asks the sphere to render itself.
Imports Grasshopper.GUI.Base

Namespace Grasshopper
Public Class GH_HSGSphereForm

    ''' <summary>
    ''' Stays Nothing until the first SizeChanged, so every mouse and paint handler checks it before
    ''' use.
    ''' </summary>
    Private m_sphere As Grasshopper.GUI.Base.GH_ColourSphere

#Region "Loading and Sizing"
    Private Sub GH_HSGSphereForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load
      ' Together these styles send all painting through Paint into an off-screen buffer, which
      ' keeps dragging on the sphere free of flicker.
      Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
      Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
    End Sub
#End Region

#Region "Mouse Events"
    Private Sub GH_HSGSphereForm_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
      ' The sphere reports whether the event changed anything, and only then is a repaint queued.
      If (m_sphere IsNot Nothing AndAlso m_sphere.MouseDown(e)) Then Me.Invalidate()
    End Sub
    Private Sub GH_HSGSphereForm_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
      If (m_sphere IsNot Nothing AndAlso m_sphere.MouseMove(e)) Then Me.Invalidate()
    End Sub
    Private Sub GH_HSGSphereForm_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
      If (m_sphere IsNot Nothing AndAlso m_sphere.MouseUp(e)) Then Me.Invalidate()
    End Sub
#End Region

#Region "Painting"
    Private Sub GH_HSGSphereForm_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
      ' Clearing first keeps the previous frame from showing through anywhere the sphere does not
      ' draw.
      e.Graphics.Clear(BackColor)
      If (m_sphere IsNot Nothing) Then m_sphere.RenderSphere(e.Graphics)
    End Sub

    Private Sub GH_HSGSphereForm_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
      ' The first resize creates the sphere at the current client size, and later resizes only
      ' move its bounds so its existing state is kept.
      If m_sphere Is Nothing Then
        m_sphere = New GH_ColourSphere(Me.ClientRectangle)
      Else
        m_sphere.Bounds = Me.ClientRectangle
      End If
      Me.Invalidate()
    End Sub
#End Region

End Class
End Namespace
