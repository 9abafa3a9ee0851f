Imports System.ComponentModel
Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Colour picker control. It draws and drives an internal GH_ColourPickerBase.
  ''' </summary>
  <DefaultEvent("ColourChanged")> Public Class GH_ColourPicker
    Inherits UserControl

    ''' <summary>
    ''' This control owns the picker. The picker does the drawing and hit testing, and this control
    ''' supplies its bounds, font and mouse input.
    ''' </summary>
    Private ReadOnly m_picker As New GH_ColourPickerBase
    ''' <summary>
    ''' True by default. The setter only stores the value, and OnMouseDoubleClick reads it.
    ''' </summary>
    Private m_numeric As Boolean = True

    Public Event ColourChanged(ByVal sender As GH_ColourPicker, ByVal e As GH_ColourPickerEventArgs)

    Public Sub New()
      ' ResizeRedraw makes every resize repaint. That matters because OnPaint is where the
      ' picker's bounds are recomputed.
      SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
      m_picker.Font = Font
      ' Any colour change inside the picker comes back through InternalColourChanged, which
      ' repaints this control and raises ColourChanged.
      AddHandler m_picker.ColorChanged, AddressOf InternalColourChanged
    End Sub

    <Browsable(False)>
    Public ReadOnly Property ColourPicker As GH_ColourPickerBase
      Get
        Return m_picker
      End Get
    End Property
    Public Property Colour As Color
      Get
        Return m_picker.Colour
      End Get
      Set(ByVal value As Color)
        ' The same colour is passed for both colour arguments, and the picker's current colour
        ' space is kept. The explicit Invalidate redraws the control whether or not the picker
        ' raises its own event.
        m_picker.SetupColourPicker(value, value, m_picker.ColourSpace)
        Invalidate()
      End Set
    End Property
    ''' <summary>Lets the user type channel values (double click a channel).</summary>
    Public Property AllowNumericInput As Boolean
      Get
        Return m_numeric
      End Get
      Set(ByVal value As Boolean)
        m_numeric = value
      End Set
    End Property
    Public Property ShowAlphaSlider As Boolean
      Get
        Return m_picker.ShowAlphaSlider
      End Get
      Set(ByVal value As Boolean)
        m_picker.ShowAlphaSlider = value
        Invalidate()
      End Set
    End Property
    Public Property ShowChannelSliders As Boolean
      Get
        Return m_picker.ShowChannelSliders
      End Get
      Set(ByVal value As Boolean)
        m_picker.ShowChannelSliders = value
        Invalidate()
      End Set
    End Property
    ''' <summary>Height the control needs at its current width.</summary>
    ''' <summary>
    ''' The colour slice of the picker's cube, in control coordinates.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property SliceRectangle As Rectangle
      Get
        ' The picker's bounds are assigned only in OnPaint, so this rectangle reflects the layout
        ' of the last paint.
        Return m_picker.Cube.Slice
      End Get
    End Property
    ''' <summary>
    ''' The padding is removed from the width before asking the picker and the vertical padding is
    ''' added back. For example, width 200 with 5 px padding on every side gives DesiredHeight(190)
    ''' + 10.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property DesiredHeight As Integer
      Get
        Return m_picker.DesiredHeight(Width - Padding.Horizontal) + Padding.Vertical
      End Get
    End Property

    Private Sub InternalColourChanged(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)
      Invalidate()
      ' The event reports this control as the sender, not the inner picker.
      RaiseEvent ColourChanged(Me, e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      e.Graphics.Clear(BackColor)
      ' Bounds are recomputed on each paint from the client size minus the padding, so Padding
      ' changes and resizes take effect on the next repaint.
      m_picker.Bounds = Rectangle.FromLTRB(Padding.Left, Padding.Top, Width - Padding.Right, Height - Padding.Bottom)
      m_picker.Render(e.Graphics)
    End Sub
    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
      MyBase.OnFontChanged(e)
      m_picker.Font = Font
    End Sub
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
      MyBase.OnMouseDown(e)
      ' The mouse is captured only when the picker reports that it took the press. A drag then
      ' keeps sending moves even outside the control.
      If m_picker.MouseDown(e, e.Location) Then Capture = True
    End Sub
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
      MyBase.OnMouseMove(e)
      m_picker.MouseMove(e, e.Location)
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
      MyBase.OnMouseUp(e)
      m_picker.MouseUp(e, e.Location)
      ' Capture is released on every mouse up, whether or not the press was taken.
      Capture = False
    End Sub
    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
      MyBase.OnMouseClick(e)
      ' The control repaints only when the picker reports that the click changed something.
      If m_picker.MouseClick(e, e.Location) Then Invalidate()
    End Sub
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
      MyBase.OnMouseDoubleClick(e)
      ' When numeric input is turned off, double clicks never reach the picker.
      If m_numeric Then m_picker.MouseDoubleClick(e, e.Location, Me, Nothing)
    End Sub
  End Class
End Namespace
