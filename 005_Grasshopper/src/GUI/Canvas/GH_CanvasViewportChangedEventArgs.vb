Namespace Grasshopper.GUI.Canvas
''' <summary>
''' Event arguments class that is used in ViewportChanged events. 
'''This contains references to the canvas as well as the new Canvas viewport.
''' </summary>
Public Class GH_CanvasViewportChangedEventArgs
  Inherits EventArgs

  ''' <summary>
  ''' Connected canvas. This serves as a link back to the canvas, but using this
  ''' method is not recommended.
  ''' </summary>
  Private m_canvas As GH_Canvas
  ''' <summary>
  ''' The canvas must not be Nothing, because Viewport dereferences it.
  ''' </summary>
  Friend Sub New(canvas As GH_Canvas)
    m_canvas = canvas
  End Sub

  Public ReadOnly Property Canvas As GH_Canvas
    Get
      Return m_canvas
    End Get
  End Property

  ''' <summary>
  ''' New Canvas View object that defines the screen->document transformation.
  ''' </summary>
  Public ReadOnly Property Viewport As GH_Viewport
    Get
      ' Read from the canvas at access time, not stored in these arguments.
      Return m_canvas.Viewport
    End Get
  End Property
End Class
End Namespace
