Namespace Grasshopper.GUI
  ''' <summary>
  ''' Mouse event on a canvas: the original Windows Forms arguments together with the location
  ''' of the cursor in canvas (model) space, as given by the canvas viewport.
  ''' </summary>
  Public Class GH_CanvasMouseEvent
    Inherits EventArgs

    Private ReadOnly m_args As MouseEventArgs
    Private ReadOnly m_canvasLocation As PointF

    ''' <summary>An event without buttons at the origin, for interactions that start without a click.</summary>
    Public Sub New()
      m_args = New MouseEventArgs(MouseButtons.None, 0, 0, 0, 0)
    End Sub

    Public Sub New(ByVal viewport As Canvas.GH_Viewport, ByVal args As MouseEventArgs)
      m_args = args
      m_canvasLocation = viewport.UnprojectPoint(New PointF(args.X, args.Y))
    End Sub

    ''' <summary>Gets the Windows Forms arguments this event was made from.</summary>
    Public ReadOnly Property WinFormsEventArgs As MouseEventArgs
      Get
        Return m_args
      End Get
    End Property

    Public ReadOnly Property Button As MouseButtons
      Get
        Return m_args.Button
      End Get
    End Property

    Public ReadOnly Property Clicks As Integer
      Get
        Return m_args.Clicks
      End Get
    End Property

    Public ReadOnly Property Delta As Integer
      Get
        Return m_args.Delta
      End Get
    End Property

    ''' <summary>Cursor location in control (pixel) space.</summary>
    Public ReadOnly Property ControlLocation As Point
      Get
        Return m_args.Location
      End Get
    End Property

    Public ReadOnly Property ControlX As Integer
      Get
        Return m_args.X
      End Get
    End Property

    Public ReadOnly Property ControlY As Integer
      Get
        Return m_args.Y
      End Get
    End Property

    ''' <summary>Cursor location in canvas space.</summary>
    Public ReadOnly Property CanvasLocation As PointF
      Get
        Return m_canvasLocation
      End Get
    End Property

    Public ReadOnly Property CanvasX As Single
      Get
        Return m_canvasLocation.X
      End Get
    End Property

    Public ReadOnly Property CanvasY As Single
      Get
        Return m_canvasLocation.Y
      End Get
    End Property
  End Class
End Namespace
