' Lets the user edit a GH_Gradient by clicking, dragging and right-clicking grips drawn in a
' panel, while a property grid shows the selected grip. Mouse events on the panel go to the
' gradient along with the panel's client rectangle. The gradient raises GradientChanged or
' SelectionChanged, and these repaint the panel and refresh or retarget the grid. The Gradient
' setter moves both handlers from the old gradient to the new one, and disposal detaches them from
' the current one.
Imports System.Drawing
Imports System.ComponentModel
Imports Grasshopper.GUI.Gradient


Namespace Grasshopper.GUI
''' <summary>
''' Provides a graphical gradient editor for the end user.
''' </summary>
Public Class GH_GradientEditor

#Region "Members"

  ''' <summary>
  ''' Underlying gradient object.
  ''' </summary>
  Protected m_gradient As New GH_Gradient()

#End Region

#Region "Methods"

  Private Sub GH_GradientEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    ' This handler is attached here rather than with a Handles clause. Each edit made in the
    ' property grid repaints the panel, so a changed grip shows in the gradient at once.
    AddHandler Me.propGrip.PropertyValueChanged, AddressOf propGrip_PropertyValueChanged
  End Sub

#End Region

#Region "Properties"

  ''' <summary>
  ''' Gets or sets the gradient object currently being edited by this Control.
  ''' </summary>
  Public Property Gradient() As GH_Gradient
    Get
      Return Me.m_gradient
    End Get
    Set(ByVal value As GH_Gradient)
      ' A null assignment becomes a fresh gradient, so m_gradient is never Nothing after a set and
      ' the handlers below always have something to draw and edit.
      If (value Is Nothing) Then value = New GH_Gradient()

      ' Detaching from the outgoing gradient first matters: otherwise it would keep repainting
      ' this control and keep it referenced after being replaced.
      If (Me.m_gradient IsNot Nothing) Then
        RemoveHandler Me.m_gradient.GradientChanged, AddressOf Gradient_Changed
        RemoveHandler Me.m_gradient.SelectionChanged, AddressOf Gradient_SelectionChanged
      End If

      Me.m_gradient = value
      Me.m_gradient.Locked = False

      Me.pnlGradient.Refresh()
      ' The grid follows the new gradient's selected grip. If that is Nothing, the grid is simply
      ' empty.
      Me.propGrip.SelectedObject = Me.m_gradient.SelectedGrip

      ' Handlers are moved to the gradient on every assignment so that changes made through the
      ' gradient repaint this dialog.
      AddHandler Me.m_gradient.GradientChanged, AddressOf Gradient_Changed
      AddHandler Me.m_gradient.SelectionChanged, AddressOf Gradient_SelectionChanged
    End Set
  End Property

#End Region

#Region "UI event handlers"
  Private Sub Gradient_Changed(sender As Object, e As GH_GradientChangedEventArgs)
    Me.pnlGradient.Refresh()
    Me.propGrip.Refresh()
  End Sub

  Private Sub Gradient_SelectionChanged(sender As Object, e As GH_GradientChangedEventArgs)
    Me.pnlGradient.Refresh()
    ' The grip is read from the gradient carried in the event args, not from m_gradient.
    Me.propGrip.SelectedObject = e.Gradient.SelectedGrip
  End Sub

  Private Sub propGrip_SelectedGridItemChanged(sender As Object, e As SelectedGridItemChangedEventArgs) Handles propGrip.SelectedGridItemChanged
    Me.pnlGradient.Refresh()
  End Sub

  Private Sub pnlGradient_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlGradient.MouseDown
    If (Me.m_gradient Is Nothing) Then Return
    If e.Button = Windows.Forms.MouseButtons.Left Then
      ' The gradient gets the client rectangle with the point, so it can place the mouse location
      ' against the same layout it paints with.
      Me.m_gradient.MouseDown(Me.pnlGradient.ClientRectangle, e.Location)
    ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
      Dim index = Me.m_gradient.NearestGrip(Me.pnlGradient.ClientRectangle, e.Location, 10)
      ' A negative index means no grip was found, and the right click does nothing.
      If (index >= 0) Then
        Me.m_gradient.DisplayGripColourPicker(Me.m_gradient(index))
      End If
    End If
  End Sub
  Private Sub pnlGradient_MouseMove(sender As Object, e As MouseEventArgs) Handles pnlGradient.MouseMove
    If (Me.m_gradient Is Nothing) Then Return

    Me.m_gradient.MouseMove(Me.pnlGradient.ClientRectangle, e.Location)
  End Sub
  Private Sub pnlGradient_MouseUp(sender As Object, e As MouseEventArgs) Handles pnlGradient.MouseUp
    If (Me.m_gradient Is Nothing) Then Return

    Me.m_gradient.MouseUp(Me.pnlGradient.ClientRectangle, e.Location, False)
  End Sub

  Private Sub pnlGradient_Paint(sender As Object, e As PaintEventArgs) Handles pnlGradient.Paint
    If (Me.m_gradient Is Nothing) Then
      e.Graphics.Clear(Me.pnlGradient.BackColor)
      Return
    End If

    ' Layers are painted back to front: background, then the colour ramp, then the grips, so the
    ' grips stay visible on top.
    Me.m_gradient.Render_Background(e.Graphics, Me.pnlGradient.ClientRectangle)
    Me.m_gradient.Render_Gradient(e.Graphics, Me.pnlGradient.ClientRectangle)
    Me.m_gradient.Render_Grips(e.Graphics, Me.pnlGradient.ClientRectangle)
  End Sub

  Private Sub propGrip_PropertyValueChanged(sender As Object, e As EventArgs)
    Me.pnlGradient.Refresh()
  End Sub

  Private Sub GH_GradientEditor_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
    ' Unhooking here stops a gradient that outlives the control from calling into a disposed panel
    ' and grid.
    If (Me.m_gradient IsNot Nothing) Then
      RemoveHandler Me.m_gradient.GradientChanged, AddressOf Gradient_Changed
      RemoveHandler Me.m_gradient.SelectionChanged, AddressOf Gradient_SelectionChanged
    End If
  End Sub

#End Region

End Class
End Namespace
